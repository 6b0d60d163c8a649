' Connects to one or more voting base stations behind the IBase interface, tracks which base IDs
' are connected and enabled, configures one question type at a time, and turns each keypad press
' into a Response stored in VoteList plus an OnKeypadResponse event. The Connect overloads,
' ConnectAll and OpenBaseConnection open the connection, and the base's replies arrive in
' BaseConnection_BaseOnLine, which maintains connectedIDList, BaseStatus and the reopen counters.
' The expected order is: connect, choose a question type with a SetQuestionTypeTo method, then
' call SendOpenPollingMessageToBase and later SendClosePollingMessageToBase. The other public
' methods pass settings requests to lazily created base and keypad managers and re-raise their
' replies as this class's own events.
Imports SunVote

Partial Friend Class MyVote
    Implements IBase

    ''' <summary>
    ''' OnKeypadResponse is raised once for each keypad press that the KeyStatus handlers accept.
    ''' OnBaseProperties is raised only from BaseManage_BaseModelInfo, and only while
    ''' raiseOnBaseProperty is True.
    ''' </summary>
    Public Event OnKeypadResponse As IBase.OnKeypadResponseEventHandler Implements IBase.OnKeypadResponse
    Public Event OnBaseAcknowledge As IBase.OnBaseAcknowledgeEventHandler Implements IBase.OnBaseAcknowledge
    Public Event OnBaseProperties As IBase.OnBasePropertiesEventHandler Implements IBase.OnBaseProperties

    ''' <summary>
    ''' Raised only from the last branch of BaseConnection_BaseOnLine, when a positive base ID that
    ''' was in connectedIDList is dropped.
    ''' </summary>
    Event OnBaseDisconnect(ByVal baseID As Long)

#Region "Vote API Events(by Vote API)"
#Region "InternalEvents" '---------------------------------------------------------------------
    ''' <summary>
    ''' The forwarding handlers further down re-raise these events with the manager's arguments
    ''' unchanged.
    ''' </summary>
    Event BaseConfig(ByVal BaseID As Long, ByVal BaseChannel As Long, ByVal KeyIDMin As Long, ByVal KeyIDMax As Long, ByVal RFPower As Long)
    Event BaseModelInfo(ByVal BaseID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
    Event BaseSoftDog(ByVal BaseID As Long, ByVal UserPart1 As String, ByVal UserPart2 As String)
    Event BasicFeature(ByVal BaseID As Long, ByVal KeyReportMode As Long, ByVal KeyOffTime As Long, ByVal BackLightMode As Long, ByVal BuzzerMode As Long, ByVal CommitMode As Long)
    Event BaseIPAddress(ByVal BaseID As Long, ByVal Address As String)
    Event MatchStatus(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
    Event ChannelEvaluate(ByVal BaseID As Long, ByVal ChannelNo As Long, ByVal RssiMax As Long, ByVal RssiAvg As Long)

    Event KeyConfig(ByVal KeyID As Long, ByVal OffTime As Long)
    Event KeyModelInfo(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
    Event KeyCommTest(ByVal KeyID As Long, ByVal SendTimes As Long, ByVal ReceiveTimes As Long, ByVal BaseRSSI As Long, ByVal KeyRSSI As Long)

    ''' <summary>
    ''' Raised by Connect(baseID) and DisConnect(baseID) when the ID list changes, and once by
    ''' BaseConnection_BaseOnLine when the reopen counters reach their limit.
    ''' </summary>
    Private Event ReopenBaseConnection()

    ''' <summary>
    ''' matchMode arrives from the manager as a Long and is cast to the enum in
    ''' BaseManage_MatchMode.
    ''' </summary>
    Public Event BaseAddConfig(ByVal baseID As Long, ByVal matchMode As Enums.BaseMatchMode, ByVal baseName As String)
#End Region
#End Region

    ''' <summary>
    ''' The one connection shared by the managers and the question objects; every forwarding method
    ''' assigns it to its manager just before the call.
    ''' </summary>
    Private _baseConnection As BaseConnection
    Private _keypadManage As KeypadManage
    Private _baseManage As BaseManage
    Private _baseConnectionMode As Enums.MyVoteBaseType
    ''' <summary>
    ''' Kept as text because it is passed straight to Open; the BaseID property converts it in both
    ''' directions.
    ''' </summary>
    Private _baseID As String
    Private _baseIP As String
    Private _status As Enums.BaseStatus
    ''' <summary>
    ''' Set True by the Connect paths before any base has answered, and cleared on disconnect. While
    ''' it is False, every SetQuestionTypeTo method except the Choices one does nothing.
    ''' </summary>
    Public _baseConnected As Boolean
    Private _isQuestionTypeSet As Boolean
    Private _isPollingOpened As Boolean
    Private _serialNumber As String
    ''' <summary>
    ''' Receives one Response for each accepted keypad press. The handlers add to it under SyncLock
    ''' on the list itself.
    ''' </summary>
    Private _voteList As List(Of Response)
    ''' <summary>
    ''' Shared across all instances; only AddToList creates and fills it, and IsVoteReceived scans
    ''' it.
    ''' </summary>
    Friend Shared portList As List(Of MyVote)

    Public ReadOnly Property SerialNumber() As String Implements IBase.SerialNumber
        Get
            Return _serialNumber
        End Get
    End Property

    Public ReadOnly Property IsPollingOpened() As Boolean Implements IBase.IsPollingOpened
        Get
            Return _isPollingOpened
        End Get
    End Property
    ''' <summary>
    ''' Builds a new, empty PollingGroup on every read, so changes made to the returned object are
    ''' not kept.
    ''' </summary>
    Public ReadOnly Property KeypadPollingGroups() As PollingGroup Implements IBase.KeypadPollingGroups
        Get
            Return New PollingGroup
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so a caller that iterates it while polling is open needs
    ''' the same SyncLock on the list that the handlers use.
    ''' </summary>
    Public ReadOnly Property VoteList() As List(Of Response) Implements IBase.VoteList
        Get
            Return _voteList
        End Get
    End Property

    ''' <summary>
    ''' The getter works only when _baseID holds a whole number, for example text set by Connect or
    ''' ConnectAll.
    ''' </summary>
    Public Property BaseID() As Integer
        Get
            Return CInt(_baseID)
        End Get
        Set(ByVal value As Integer)
            _baseID = CStr(value)
        End Set
    End Property

    Public ReadOnly Property BaseIP() As String
        Get
            Return _baseIP
        End Get
    End Property

    Public ReadOnly Property QuestionType() As String
        Get
            ' Returns the enum member name of the current question type, such as "Choices".
            Return currentQuestionType.ToString()
        End Get
    End Property

    Public Property BaseStatus() As Enums.BaseStatus Implements IBase.BaseStatus
        Get
            Return _status
        End Get
        Set(ByVal value As Enums.BaseStatus)
            _status = value
        End Set
    End Property


#Region "Question Types"
    ''' <summary>
    ''' One object per question type. Each SetQuestionTypeTo method replaces its own object, and
    ''' Start and Stop act only on the object that matches currentQuestionType.
    ''' </summary>
    Private signIn As SunVote.SignIn
    Private choices As SunVote.Choices
    Private trueFalse As SunVote.TrueFalse
    Private grade As SunVote.Grade
    Private sequence As SunVote.Sequence
    Private number As SunVote.Number
    Private rushAnswer As SunVote.RushAnswer
    Private message As SunVote.Message
    ''' <summary>
    ''' Stored by SetQuestionTypeToMessage and passed to message.Start when polling opens.
    ''' </summary>
    Private messageTxt As String
    Private messageKeyID As String
    Private previousQuestionType As Enums.QuestionType
    Private currentQuestionType As Enums.QuestionType
#End Region

    Private handlerAdded As Boolean

    ''' <summary>
    ''' Creates the base manager if needed and subscribes four of its events. BaseModelInfo is not
    ''' subscribed here; OpenBaseConnection attaches it. Calling this method twice subscribes each
    ''' handler twice, so every event would then run its handler two times.
    ''' </summary>
    Private Sub AddBaseManageHandlers()

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If
        AddHandler _baseManage.BaseConfig, BaseConfigDelegate
        AddHandler _baseManage.BasicFeature, BasicFeatureDelegate
        AddHandler _baseManage.MatchStatus, MatchStatusDelegate

        AddHandler _baseManage.BaseAddConfig, BaseMatchModeDelegate

    End Sub

    ''' <summary>
    ''' Kept in fields because RemoveHandler only detaches a handler when it is given the same
    ''' delegate instance that AddHandler used.
    ''' </summary>
    Private BaseModelInfoDelegate As IBaseManageEvents_BaseModelInfoEventHandler
    Private BaseConfigDelegate As IBaseManageEvents_BaseConfigEventHandler
    Private BaseConnectionDelegate As IBaseConnectionEvents_BaseOnLineEventHandler
    Private BasicFeatureDelegate As IBaseManageEvents_BasicFeatureEventHandler
    Private MatchStatusDelegate As IBaseManageEvents_MatchStatusEventHandler
    Private BaseMatchModeDelegate As IBaseManageEvents_BaseAddConfigEventHandler

    Private KeyConfigDelegate As IKeypadManageEvents_KeyConfigEventHandler
    Private KeyModelInfoDelegate As IKeypadManageEvents_KeyModelInfoEventHandler


    ''' <summary>
    ''' Base IDs, as text, that have reported online or were added through Connect(baseID).
    ''' OpenBaseConnection joins them to reopen the connection.
    ''' </summary>
    Private connectedIDList As List(Of String)
    ''' <summary>
    ''' The subset of connected IDs whose keypad responses are accepted; the KeyStatus handlers drop
    ''' presses from any other base.
    ''' </summary>
    Private enabledIDList As List(Of String)
    ''' <summary>
    ''' Distinct positive base IDs reported since the last OpenBaseConnection; it feeds the reopen
    ''' trigger in BaseConnection_BaseOnLine.
    ''' </summary>
    Private reportedIDList As List(Of String)
    ''' <summary>
    ''' Counts notifications whose base ID is zero or below, which is the other half of the reopen
    ''' trigger.
    ''' </summary>
    Private countZero As Integer
    ''' <summary>
    ''' While True, an online notification requests model info, and the model-info reply is raised
    ''' as OnBaseProperties. ConnectAll clears it and OpenBaseConnection sets it.
    ''' </summary>
    Private raiseOnBaseProperty As Boolean
    ''' <summary>
    ''' A one-shot flag that lets ReopenBaseConnection fire once per Connect or ConnectAll call.
    ''' </summary>
    Private raiseReopenBaseConnection As Boolean


    ''' <summary>
    ''' Starts the object for currentQuestionType and logs the value its Start call returns. A
    ''' maxValidAnswerNumber of zero keeps the limit set when the type was configured. Any other
    ''' value overrides Options for Choices, NumericalGrade for Grade, OptionalN for Sequence and
    ''' Max for Number, and is ignored for the other types.
    ''' </summary>
    Private Sub StartQuestionType(ByVal maxValidAnswerNumber As Integer)

        ' Sentinel for the log; it stays -9999 only when currentQuestionType matches none of the
        ' cases.
        Dim returnNumber As Integer = -9999

        If _isQuestionTypeSet Then
            Select Case currentQuestionType

                Case Enums.QuestionType.SignIn
                    returnNumber = signIn.Start

                Case Enums.QuestionType.Choices
                    If maxValidAnswerNumber <> 0 Then
                        choices.Options = maxValidAnswerNumber
                    End If

                    returnNumber = choices.Start

                Case Enums.QuestionType.TrueFalse
                    returnNumber = trueFalse.Start

                Case Enums.QuestionType.Grade
                    If maxValidAnswerNumber <> 0 Then
                        grade.NumericalGrade = maxValidAnswerNumber
                    End If

                    returnNumber = grade.Start

                Case Enums.QuestionType.Sequence

                    If maxValidAnswerNumber <> 0 Then
                        sequence.OptionalN = maxValidAnswerNumber
                    End If
                    returnNumber = sequence.Start


                Case Enums.QuestionType.Number

                    If maxValidAnswerNumber <> 0 Then
                        number.Max = maxValidAnswerNumber
                    End If
                    returnNumber = number.Start

                Case Enums.QuestionType.RushAnswer
                    returnNumber = rushAnswer.Start

                Case Enums.QuestionType.Message
                    ' Message takes its target key ID and text as Start arguments, using the
                    ' values SetQuestionTypeToMessage saved.
                    returnNumber = message.Start(messageKeyID, messageTxt)

            End Select

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " start() function return value = " & returnNumber, String.Empty, Enums.LogType.Information)

        End If
    End Sub

    ''' <summary>
    ''' Does nothing until some question type has been set.
    ''' </summary>
    Public Sub StopQuestionType()
        If _isQuestionTypeSet Then
            ' Any exception from Stop is discarded, for example when the object for the current
            ' type was never created, so closing a poll never throws from here.
            Try
                Select Case currentQuestionType
                    Case Enums.QuestionType.SignIn
                        signIn.Stop()

                    Case Enums.QuestionType.Choices
                        choices.Stop()

                    Case Enums.QuestionType.TrueFalse
                        trueFalse.Stop()

                    Case Enums.QuestionType.Grade
                        grade.Stop()

                    Case Enums.QuestionType.Sequence
                        sequence.Stop()

                    Case Enums.QuestionType.Number
                        number.Stop()

                    Case Enums.QuestionType.RushAnswer
                        rushAnswer.Stop()
                    Case Enums.QuestionType.Message
                        message.Stop()

                End Select
            Catch ex As Exception
            End Try
        End If
    End Sub

#Region "Events for vote API"
    ''' <summary>
    ''' Handles delivery status for a sent message. Unlike the other handlers it does not check
    ''' enabledIDList, it stores sendStatus as the vote value, and it reports base 0 in the event.
    ''' </summary>
    Private Sub Message_KeyStatus(ByVal keyID As Integer, ByVal sendStatus As Integer)

        ' The decimal digits of keyID are read as hexadecimal. For example, keyID 25 becomes the
        ' text "25", which parses as 0x25 = 37.
        Dim keypadSerial As Integer = Convert.ToInt32(Convert.ToString(keyID), 16)

        ' The handlers lock on the list itself, so a reader holding the same lock sees no partial
        ' Add.
        SyncLock _voteList
            _voteList.Add(
            Utility.CreateVote(sendStatus.ToString(), keyID, keypadSerial, 0)
            )

        End SyncLock
        RaiseEvent OnKeypadResponse(Config.SessionID, "", 0, 0, keyID, keypadSerial, 0, 0, 0, 0, "")

    End Sub

    ''' <summary>
    ''' Presses from bases outside enabledIDList are dropped. This lets Disable(baseID) silence one
    ''' base while the question stays started on the others.
    ''' </summary>
    Private Sub RushAnswer_KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal keyValue As String, ByVal keyTime As Double)

        If enabledIDList.Contains(baseTag) Then

            Dim keypadSerial As Integer = Convert.ToInt32(Convert.ToString(keyID), 16)
            SyncLock _voteList
                _voteList.Add(
                    Utility.CreateVote(keyValue.ToString(), keyID, keypadSerial, keyTime)
                )
            End SyncLock
            ' baseTag must parse as a Long. The vote stores keyTime and the event carries both
            ' keyTime and the raw keyValue.
            RaiseEvent OnKeypadResponse(Config.SessionID, "", Long.Parse(baseTag), 0, keyID, keypadSerial, keyTime, 0, 0, 0, keyValue)

        End If

    End Sub

    Private Sub Number_KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal keyValue As String, ByVal keyTime As Double)

        If enabledIDList.Contains(baseTag) Then

            Dim keypadSerial As Integer = Convert.ToInt32(Convert.ToString(keyID), 16)
            SyncLock _voteList
                _voteList.Add(
                    Utility.CreateVote(keyValue.ToString(), keyID, keypadSerial, keyTime)
                )
            End SyncLock
            RaiseEvent OnKeypadResponse(Config.SessionID, "", Long.Parse(baseTag), 0, keyID, keypadSerial, keyTime, 0, 0, 0, keyValue)

        End If

    End Sub

    Private Sub Sequence_KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal keyValue As String, ByVal keyTime As Double)

        If enabledIDList.Contains(baseTag) Then

            Dim keypadSerial As Integer = Convert.ToInt32(Convert.ToString(keyID), 16)
            SyncLock _voteList
                _voteList.Add(
                    Utility.CreateVote(keyValue.ToString(), keyID, keypadSerial, keyTime)
                )
            End SyncLock
            RaiseEvent OnKeypadResponse(Config.SessionID, "", Long.Parse(baseTag), 0, keyID, keypadSerial, keyTime, 0, 0, 0, keyValue)

        End If

    End Sub

    ''' <summary>
    ''' Grade presses carry no time, so 0 is used for both the stored vote and the event.
    ''' </summary>
    Private Sub Grade_KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal keyValue As String)

        If enabledIDList.Contains(baseTag) Then

            Dim keypadSerial As Integer = Convert.ToInt32(Convert.ToString(keyID), 16)
            SyncLock _voteList
                _voteList.Add(
                    Utility.CreateVote(keyValue.ToString(), keyID, keypadSerial, 0)
                )
            End SyncLock
            RaiseEvent OnKeypadResponse(Config.SessionID, "", Long.Parse(baseTag), 0, keyID, keypadSerial, 0, 0, 0, 0, keyValue)

        End If

    End Sub

    ''' <summary>
    ''' The stored vote records time 0, while the event passes keyTime on.
    ''' </summary>
    Private Sub TrueFalse_KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal keyValue As String, ByVal keyTime As Double)

        If enabledIDList.Contains(baseTag) Then

            Dim keypadSerial As Integer = Convert.ToInt32(Convert.ToString(keyID), 16)
            SyncLock _voteList
                _voteList.Add(
                    Utility.CreateVote(keyValue.ToString(), keyID, keypadSerial, 0)
                )
            End SyncLock
            RaiseEvent OnKeypadResponse(Config.SessionID, "", Long.Parse(baseTag), 0, keyID, keypadSerial, keyTime, 0, 0, 0, keyValue)

        End If

    End Sub

    Private Sub Choices_KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal keyValue As String, ByVal keyTime As Double)

        If enabledIDList.Contains(baseTag) Then

            Dim keypadSerial As Integer = Convert.ToInt32(Convert.ToString(keyID), 16)
            SyncLock _voteList
                _voteList.Add(
                    Utility.CreateVote(keyValue.ToString(), keyID, keypadSerial, keyTime)
                )
            End SyncLock
            RaiseEvent OnKeypadResponse(Config.SessionID, "", Long.Parse(baseTag), 0, keyID, keypadSerial, keyTime, 0, 0, 0, keyValue)

        End If

    End Sub

    ''' <summary>
    ''' SignIn presses carry no time; valueType is not recorded in either the vote or the event.
    ''' </summary>
    Private Sub SignIn_KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal valueType As Integer, ByVal keyValue As String)

        If enabledIDList.Contains(baseTag) Then

            Dim keypadSerial As Integer = Convert.ToInt32(Convert.ToString(keyID), 16)
            SyncLock _voteList
                _voteList.Add(
                    Utility.CreateVote(keyValue.ToString(), keyID, keypadSerial, 0)
                )
            End SyncLock
            RaiseEvent OnKeypadResponse(Config.SessionID, "", Long.Parse(baseTag), 0, keyID, keypadSerial, 0, 0, 0, 0, keyValue)

        End If

    End Sub

#End Region


    ''' <summary>
    ''' Creates the shared list on first use. It does not check for duplicates, so calling it twice
    ''' for one instance adds that instance twice.
    ''' </summary>
    Private Sub AddToList()
        If portList Is Nothing Then
            portList = New List(Of MyVote)
        End If
        portList.Add(Me)
    End Sub

    ''' <summary>
    ''' True as soon as any registered instance holds at least one vote. AddToList must have run at
    ''' least once, because portList is only created there.
    ''' </summary>
    Private Shared Function IsVoteReceived() As Boolean
        For Each vote As MyVote In portList
            If vote.VoteList.Count > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Updates connection state from the base's online notifications, then counts the notification
    ''' toward the reopen trigger. An online report always wins. A disconnect report for a connected
    ''' base changes status only once connectedIDList is already empty. Any other report removes
    ''' that base from both ID lists.
    ''' </summary>
    Private Sub BaseConnection_BaseOnLine(ByVal baseID As Integer, ByVal baseState As Integer)

        If baseState = Enums.MyVoteBaseState.OnLine Then

            _baseConnected = True
            ' The lists hold text, so the Integer baseID is converted to its decimal string for
            ' Contains, Add and Remove.
            If Not connectedIDList.Contains(baseID) Then
                connectedIDList.Add(baseID)
            End If
            BaseStatus = Enums.BaseStatus.Connected
            ' The manager is pointed at the live connection before the model-info request below is
            ' sent through it.
            _baseManage.BaseConnection = _baseConnection
            If raiseOnBaseProperty Then
                ' The reply comes back through BaseManage_BaseModelInfo, which turns it into
                ' OnBaseProperties.
                _baseManage.GetModelInfo(baseID)
            End If


        ElseIf _status = Enums.BaseStatus.Connected And baseState = Enums.MyVoteBaseState.Disconnected And _baseConnected Then
            If connectedIDList.Count = 0 Then
                _baseConnected = False
                _status = Enums.BaseStatus.Disconnected
            End If

        Else
            ' Skipped once this object is already fully disconnected, so late reports after
            ' DisConnect change nothing.
            If _baseConnected Or _status <> Enums.BaseStatus.Disconnected Then

                If baseID > 0 Then
                    If enabledIDList.Contains(baseID) Then
                        enabledIDList.Remove(baseID)
                    End If
                    If connectedIDList.Contains(baseID) Then
                        connectedIDList.Remove(baseID)
                        If connectedIDList.Count = 0 Then
                            _status = Enums.BaseStatus.Disconnected
                        End If

                        ' Raised only when the ID was actually listed, so repeated reports for the
                        ' same base raise it once.
                        RaiseEvent OnBaseDisconnect(baseID)
                    End If

                End If
            End If
        End If

        ' Every notification is tallied here, whatever its state, toward the reopen trigger below.
        ' reportedIDList and countZero are reset only by OpenBaseConnection, and countZero also by
        ' Connect paths that clear it.
        If baseID > 0 Then
            If Not reportedIDList.Contains(baseID) Then
                reportedIDList.Add(baseID)
            End If
        Else
            countZero += 1
        End If
        ' For example, after a reopen, bases 1 to 8 each reporting once bring reportedIDList to 8,
        ' and nine reports with ID 0 push countZero to 9; either one raises the event. Because the
        ' flag is then cleared, later reports do not raise it again until Connect or ConnectAll
        ' sets the flag.
        If (reportedIDList.Count = 8 Or countZero > 8) AndAlso raiseReopenBaseConnection Then
            countZero = 0
            raiseReopenBaseConnection = False
            RaiseEvent ReopenBaseConnection()
        End If


    End Sub

    ''' <summary>
    ''' Resets the reopen counters, opens once with ID 0 while model-info replies are detached, then
    ''' opens again with the joined list of connected IDs, or with 0 if the list is empty.
    ''' </summary>
    Private Sub OpenBaseConnection()
        countZero = 0
        reportedIDList.Clear()
        Dim strConnectedIDs As String = String.Empty
        ' Detached so that model-info replies prompted by the first Open do not reach
        ' BaseManage_BaseModelInfo; the handler is reattached before the second Open.
        RemoveHandler _baseManage.BaseModelInfo, BaseModelInfoDelegate
        _baseConnection.Open(_baseConnectionMode, 0)
        AddHandler _baseManage.BaseModelInfo, BaseModelInfoDelegate
        ' Joins the IDs with commas and trims the trailing one. For example, {"1","3"} becomes
        ' "1,3," and then "1,3".
        For Each baseID As String In connectedIDList
            strConnectedIDs &= baseID & ","
        Next

        ' Set before the second Open so the online reports it triggers request model info and
        ' raise OnBaseProperties.
        raiseOnBaseProperty = True
        If strConnectedIDs.Length > 0 Then
            strConnectedIDs = strConnectedIDs.Substring(0, strConnectedIDs.Length - 1)
            _baseConnection.Open(_baseConnectionMode, strConnectedIDs)
        Else
            _baseConnection.Open(_baseConnectionMode, 0)
        End If

    End Sub

    ''' <summary>
    ''' This and the similar handlers below re-raise the manager events one to one, so listeners
    ''' subscribe to this class instead of to the managers.
    ''' </summary>
    Private Sub BaseManage_BaseConfig(ByVal BaseID As Long, ByVal BaseChannel As Long, ByVal KeyIDMin As Long, ByVal KeyIDMax As Long, ByVal RFPower As Long)

        RaiseEvent BaseConfig(BaseID, BaseChannel, KeyIDMin, KeyIDMax, RFPower)

    End Sub

    Private Sub BaseManage_BaseModelInfo(ByVal BaseID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
        If raiseOnBaseProperty Then

            ' Reports the stored _baseIP, an OnLine state, the current count of connected bases
            ' and a new empty PollingGroup; HModel is dropped.
            RaiseEvent OnBaseProperties(_baseIP, BaseID, Enums.MyVoteBaseState.OnLine, HVer, SVer, HSerial, connectedIDList.Count, New PollingGroup)

        End If
    End Sub

    Private Sub BaseManage_MatchStatus(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)

        RaiseEvent MatchStatus(KeyID, HModel, HVer, SVer, HSerial)

    End Sub

    Private Sub BaseManage_BaseSoftDog(ByVal BaseID As Long, ByVal UserPart1 As String, ByVal UserPart2 As String)

        RaiseEvent BaseSoftDog(BaseID, UserPart1, UserPart2)

    End Sub

    Private Sub BaseManage_ChannelEvaluate(ByVal BaseID As Long, ByVal ChannelNo As Long, ByVal RssiMax As Long, ByVal RssiAvg As Long)

        RaiseEvent ChannelEvaluate(BaseID, ChannelNo, RssiMax, RssiAvg)

    End Sub

    Private Sub BaseManage_BasicFeature(ByVal BaseID As Long, ByVal KeyReportMode As Long, ByVal KeyOffTime As Long, ByVal BackLightMode As Long, ByVal BuzzerMode As Long, ByVal CommitMode As Long)

        RaiseEvent BasicFeature(BaseID, KeyReportMode, KeyOffTime, BackLightMode, BuzzerMode, CommitMode)

    End Sub

    Private Sub BaseManage_BaseIPAddress(ByVal BaseID As Long, ByVal Address As String)

        RaiseEvent BaseIPAddress(BaseID, Address)

    End Sub

    Private Sub KeyManage_KeyConfig(ByVal KeyID As Long, ByVal OffTime As Long)

        RaiseEvent KeyConfig(KeyID, OffTime)

    End Sub

    Private Sub KeyManage_KeyModelInfo(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)

        RaiseEvent KeyModelInfo(KeyID, HModel, HVer, SVer, HSerial)

    End Sub

    Private Sub KeyManage_KeyCommTest(ByVal KeyID As Long, ByVal SendTimes As Long, ByVal ReceiveTimes As Long, ByVal BaseRSSI As Long, ByVal KeyRSSI As Long)

        RaiseEvent KeyCommTest(KeyID, SendTimes, ReceiveTimes, BaseRSSI, KeyRSSI)

    End Sub

    Private Sub BaseManage_MatchMode(ByVal baseID As Long, ByVal matchMode As Long, ByVal baseName As String)

        ' Converting a Long to an enum does not validate it, so a value outside
        ' Enums.BaseMatchMode passes through unchanged.
        RaiseEvent BaseAddConfig(baseID, CType(matchMode, Enums.BaseMatchMode), baseName)

    End Sub

    ''' <summary>
    ''' Every keypad method creates the keypad manager on first use and assigns it the current
    ''' connection before each call.
    ''' </summary>
    Public Sub KeypadRemoteOff(ByVal KeyID As Long)

        If _keypadManage Is Nothing Then
            _keypadManage = New KeypadManage
        End If

        _keypadManage.BaseConnection = _baseConnection
        _keypadManage.RemoteOff(KeyID)

    End Sub

    Public Sub KeypadGetConfig()

        If _keypadManage Is Nothing Then
            _keypadManage = New KeypadManage
        End If

        _keypadManage.BaseConnection = _baseConnection
        _keypadManage.GetConfig()
    End Sub

    Public Sub KeypadSetConfig(ByVal KeyID As Long, ByVal OffTime As Long)

        If _keypadManage Is Nothing Then
            _keypadManage = New KeypadManage
        End If

        _keypadManage.BaseConnection = _baseConnection
        _keypadManage.SetConfig(KeyID, OffTime)

    End Sub

    Public Sub KeypadGetModelInfo()

        If _keypadManage Is Nothing Then
            _keypadManage = New KeypadManage
        End If

        _keypadManage.BaseConnection = _baseConnection
        _keypadManage.GetModelInfo()

    End Sub

    Public Function KeypadStartCommTest(ByVal KeyID As Long) As String

        If _keypadManage Is Nothing Then
            _keypadManage = New KeypadManage
        End If

        _keypadManage.BaseConnection = _baseConnection
        Return _keypadManage.StartCommTest(KeyID)

    End Function

    Public Function KeypadStopCommTest() As String
        If _keypadManage Is Nothing Then
            _keypadManage = New KeypadManage
        End If

        _keypadManage.BaseConnection = _baseConnection
        Return _keypadManage.StopCommTest()
    End Function

    Public Sub KeypadShowKeyInfo(ByVal KeyID As Long, ByVal ShowMode As Long)

        If _keypadManage Is Nothing Then
            _keypadManage = New KeypadManage()
        End If

        _keypadManage.BaseConnection = _baseConnection
        ' Called late-bound through Object, so the member name is resolved only at run time.
        CObj(_keypadManage).KeypadShowKeyInfo(KeyID, ShowMode)

    End Sub

    ''' <summary>
    ''' Every base method follows the same pattern: create the base manager on first use, then
    ''' assign it the current connection before each call.
    ''' </summary>
    Public Sub GetBasicFeature(ByVal baseID As String)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        _baseManage.GetBasicFeature(baseID)
    End Sub

    Public Sub SetBasicFeature(ByVal baseID As String, ByVal KeyReportMode As Long, ByVal KeyOffTime As Long, ByVal BackLightMode As Long, ByVal BuzzerMode As Long, ByVal CommitMode As Long)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        _baseManage.SetBasicFeature(baseID, KeyReportMode, KeyOffTime, BackLightMode, BuzzerMode, CommitMode)
    End Sub

    Public Sub GetConfig(ByVal baseID As String)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If
        _baseManage.BaseConnection = _baseConnection
        _baseManage.GetConfig(baseID)
    End Sub

    Public Sub SetConfig(ByVal BaseID As Long, ByVal BaseNewID As Long, ByVal BaseChannel As Long, ByVal KeyIDMin As Long, ByVal KeyIDMax As Long, ByVal RFPower As Long)
        ' The new base ID must be between 1 and 8. Values outside that range return without
        ' sending anything or raising an error.
        If BaseNewID <= 0 Then
            Exit Sub
        End If
        If BaseNewID > 8 Then
            Exit Sub
        End If
        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection

        _baseManage.SetConfig(BaseID, BaseNewID, BaseChannel, KeyIDMin, KeyIDMax, RFPower)

    End Sub

    Public Sub GetModelInfo(ByVal baseID As String)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        _baseManage.GetModelInfo(baseID)

    End Sub

    Public Function StartMatch(ByVal baseID As String) As Boolean

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        Return _baseManage.StartMatch(baseID)

    End Function

    Public Function StopMatch() As Boolean

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        Return _baseManage.StopMatch()
    End Function

    Public Sub GetSoftDog(ByVal baseID As String, ByVal Password As String)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If
        _baseManage.BaseConnection = _baseConnection
        _baseManage.GetSoftDog(baseID, Password)
    End Sub

    Public Sub SetSoftDog(ByVal baseID As String, ByVal Password As String, ByVal UserPart1 As String, ByVal UserPart2 As String)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        _baseManage.SetSoftDog(baseID, Password, UserPart1, UserPart2)

    End Sub

    Public Function StartChannelEvaluate(ByVal baseID As String) As Boolean

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        Return _baseManage.StartChannelEvaluate(baseID)

    End Function

    Public Sub StopChannelEvaluate()

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        _baseManage.StopChannelEvaluate()

    End Sub

    Public Sub GetIPAddress(ByVal baseID As String)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        _baseManage.GetIPAddress(baseID)

    End Sub

    Public Sub SetIPAddress(ByVal baseID As String, ByVal newBaseIP As String)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        _baseManage.SetIPAddress(baseID, newBaseIP)

    End Sub

    Public Sub SetMatchMode(ByVal baseID As Long, ByVal matchMode As Enums.BaseMatchMode, ByVal baseName As String)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        _baseManage.SetAddConfig(baseID, matchMode, baseName)

    End Sub

    Public Sub GetMatchMode(ByVal baseID As Long)

        If _baseManage Is Nothing Then
            _baseManage = New BaseManage
        End If

        _baseManage.BaseConnection = _baseConnection
        _baseManage.GetAddConfig(CInt(baseID))

    End Sub
    ''' <summary>
    ''' Reopens using the settings already stored by the three-argument Connect or ConnectAll, and
    ''' returns False when the connection or base ID is missing, or when TCP/IP mode has no IP. It
    ''' also arms the one-shot reopen trigger.
    ''' </summary>
    Public Function Connect() As Boolean Implements IBase.Connect
        raiseReopenBaseConnection = True
        Dim returnValue As Boolean = False


        If _baseConnection IsNot Nothing AndAlso _baseID IsNot Nothing Then
            ' Set before the IP check, so it is True even on the path that returns False.
            _baseConnected = True
            If _baseConnectionMode = Enums.MyVoteBaseType.TCPIP Then
                If _baseIP Is Nothing Then
                    returnValue = False
                Else
                    ' In TCP/IP mode the IP is copied onto the connection before Open, because
                    ' Open receives only the mode and the ID.
                    _baseConnection.BaseIP = _baseIP
                    _baseConnection.Open(_baseConnectionMode, _baseID)
                    returnValue = True
                End If
            Else
                _baseConnection.Open(_baseConnectionMode, _baseID)
                returnValue = True
            End If
        End If


        Return returnValue

    End Function

    ''' <summary>
    ''' Adds one base to the list and asks for a reopen. An ID that is already listed changes
    ''' nothing and raises no event.
    ''' </summary>
    Public Sub Connect(ByVal baseID As String)
        If Not connectedIDList.Contains(baseID) Then
            connectedIDList.Add(baseID)
            RaiseEvent ReopenBaseConnection()
        End If
    End Sub
    ''' <summary>
    ''' Opens with the given ID text after clearing connectedIDList, so the list is rebuilt from the
    ''' online reports that follow. Model-info requests and OnBaseProperties stay off until
    ''' OpenBaseConnection turns them on again.
    ''' </summary>
    Public Sub ConnectAll(ByVal baseID As String)
        raiseOnBaseProperty = False
        raiseReopenBaseConnection = True
        countZero = 0


        Me._baseID = baseID
        connectedIDList.Clear()
        _baseConnection.Open(_baseConnectionMode, Me._baseID)
    End Sub
    ''' <summary>
    ''' Stores mode, ID and IP, creates the connection if none exists, opens it and always returns
    ''' True. Unlike the parameterless Connect, it does not copy the IP onto the connection.
    ''' </summary>
    Public Function Connect(ByVal baseConnectionMode As Enums.MyVoteBaseType, ByVal baseID As String, ByVal baseIP As String)

        _baseConnectionMode = baseConnectionMode
        _baseID = baseID
        _baseIP = baseIP

        _baseConnected = True

        If _baseConnection Is Nothing Then
            _baseConnection = New BaseConnection
        End If

        _baseConnection.Open(_baseConnectionMode, _baseID)
        Return True

    End Function

    ''' <summary>
    ''' Stops any running question first. Exceptions are discarded, so a failure inside the Try
    ''' leaves the flags unchanged.
    ''' </summary>
    Public Sub DisConnect() Implements IBase.DisConnect
        Try
            SendClosePollingMessageToBase()

            _baseConnected = False
            BaseStatus = Enums.BaseStatus.Disconnected
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Removes one base and asks for a reopen. An ID that is not listed changes nothing and raises
    ''' no event.
    ''' </summary>
    Public Sub DisConnect(ByVal baseID As String)
        If connectedIDList.Contains(baseID) Then
            connectedIDList.Remove(baseID)
            RaiseEvent ReopenBaseConnection()
        End If

    End Sub

    ''' <summary>
    ''' Clears the BaseOnLine delegate field before closing, so a later RemoveHandlers passes
    ''' Nothing for that event.
    ''' </summary>
    Public Sub CloseBaseConnection()

        BaseConnectionDelegate = Nothing
        _baseConnection.Close()

    End Sub

    ''' <summary>
    ''' Detaches each manager's handlers with the stored delegates and then clears most of the
    ''' fields, so it must run before those fields are replaced.
    ''' </summary>
    Private Sub RemoveHandlers()
        If _baseConnection IsNot Nothing Then
            RemoveHandler _baseConnection.BaseOnLine, BaseConnectionDelegate
        End If

        If _baseManage IsNot Nothing Then
            RemoveHandler _baseManage.BaseConfig, BaseConfigDelegate
            RemoveHandler _baseManage.BaseModelInfo, BaseModelInfoDelegate
            RemoveHandler _baseManage.BasicFeature, BasicFeatureDelegate
            RemoveHandler _baseManage.MatchStatus, MatchStatusDelegate
            RemoveHandler _baseManage.BaseAddConfig, BaseMatchModeDelegate

            BaseConfigDelegate = Nothing
            BaseModelInfoDelegate = Nothing
            BasicFeatureDelegate = Nothing
            MatchStatusDelegate = Nothing
            BaseMatchModeDelegate = Nothing
        End If

        If _keypadManage IsNot Nothing Then
            RemoveHandler _keypadManage.KeyConfig, KeyConfigDelegate
            RemoveHandler _keypadManage.KeyModelInfo, KeyModelInfoDelegate

            KeyConfigDelegate = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Enables every connected base. The question type and the Enabled status are applied only when
    ''' a question type has been set.
    ''' </summary>
    Public Sub Enable() Implements IBase.Enable
        enabledIDList.Clear()
        For Each baseID As String In connectedIDList

            enabledIDList.Add(baseID)

        Next
        If _isQuestionTypeSet Then
            EnableQuestionType()

            Me.BaseStatus = Enums.BaseStatus.Enabled
        End If

    End Sub
    ''' <summary>
    ''' Adds a base only if it is connected and not yet enabled, calling EnableQuestionType each
    ''' time one is added. For example, with {1,2} connected, Enable("1") leaves status unchanged,
    ''' and Enable("2") makes the counts equal so status becomes Enabled. With no connected bases
    ''' the counts are both zero, so any call sets Enabled.
    ''' </summary>
    Public Sub Enable(ByVal BaseID As String)
        If Not enabledIDList.Contains(BaseID) And connectedIDList.Contains(BaseID) Then
            enabledIDList.Add(BaseID)
            EnableQuestionType()
        End If

        If enabledIDList.Count = connectedIDList.Count Then
            If BaseStatus <> Enums.BaseStatus.Enabled Then
                BaseStatus = Enums.BaseStatus.Enabled
            End If
        End If

    End Sub

    ''' <summary>
    ''' Drops every enabled base, so the KeyStatus handlers ignore all presses from now on.
    ''' </summary>
    Public Sub Disable() Implements IBase.Disable
        enabledIDList.Clear()
        DisableQuestionType()

        BaseStatus = Enums.BaseStatus.Disabled
    End Sub
    Public Sub Disable(ByVal BaseID As String)
        If enabledIDList.Contains(BaseID) Then
            enabledIDList.Remove(BaseID)
        End If

        ' The question type is disabled only when the last enabled base is removed; a call for an
        ' ID that is not listed still triggers this if the list is already empty.
        If enabledIDList.Count = 0 Then
            DisableQuestionType()
            BaseStatus = Enums.BaseStatus.Disabled
        End If
    End Sub

    ''' <summary>
    ''' Each SetQuestionTypeTo method calls ResetPreviousQuestionType with the new type first, then
    ''' builds a fresh object bound to the shared connection, and then marks a question type as set.
    ''' </summary>
    Public Sub SetQuestionTypeToSignIn(ByVal signINMode As Enums.SignInMode, ByVal startMode As Enums.StartMode)
        If _baseConnected Then
            ResetPreviousQuestionType(Enums.QuestionType.SignIn)
            signIn = New SunVote.SignIn

            signIn.let_BaseConnection(_baseConnection)
            signIn.Mode = signINMode
            signIn.StartMode = startMode

            _isQuestionTypeSet = True

        End If
    End Sub

    Public Sub SetQuestionTypeToChoices(ByVal startMode As Enums.StartMode, ByVal lessEnabled As Enums.LessEnabled, ByVal modifyMode As Enums.ModifyMode, ByVal optionMode As Enums.OptionsMode, ByVal secracyMode As Enums.SecrecyMode, ByVal maxOption As Integer, ByVal optionalN As Integer)

        ' Unlike the other SetQuestionTypeTo methods, this one runs without checking
        ' _baseConnected.
        ResetPreviousQuestionType(Enums.QuestionType.Choices)
        choices = New SunVote.Choices

        choices.let_BaseConnection(_baseConnection)
        choices.LessEnabled = lessEnabled
        choices.Options = maxOption
        choices.ModifyMode = modifyMode
        choices.OptionsMode = optionMode
        choices.OptionalN = optionalN
        choices.StartMode = startMode
        choices.SecrecyMode = secracyMode

        _isQuestionTypeSet = True

    End Sub

    Public Sub SetQuestionTypeToTrueFalse(ByVal trueFalseMode As Enums.TrueFalseMode, ByVal startMode As Enums.StartMode, ByVal modifyMode As Enums.ModifyMode, ByVal secracyMode As Enums.SecrecyMode)
        If _baseConnected Then
            ResetPreviousQuestionType(Enums.QuestionType.TrueFalse)
            trueFalse = New SunVote.TrueFalse

            trueFalse.let_BaseConnection(_baseConnection)
            trueFalse.Mode = trueFalseMode
            trueFalse.ModifyMode = modifyMode
            trueFalse.SecrecyMode = secracyMode
            trueFalse.StartMode = startMode

            _isQuestionTypeSet = True

        End If
    End Sub

    Public Sub SetQuestionTypeToGrade(ByVal startMode As Enums.StartMode, ByVal modifyMode As Enums.ModifyMode, ByVal secracyMode As Enums.SecrecyMode, ByVal numericalGrade As Integer)
        If _baseConnected Then

            ResetPreviousQuestionType(Enums.QuestionType.Grade)

            grade = New SunVote.Grade

            grade.let_BaseConnection(_baseConnection)
            grade.NumericalGrade = numericalGrade
            grade.StartMode = startMode
            grade.ModifyMode = modifyMode
            grade.SecrecyMode = secracyMode

            _isQuestionTypeSet = True
        End If
    End Sub

    Public Sub SetQuestionTypeToSequence(ByVal startMode As Enums.StartMode, ByVal lessEnabled As Enums.LessEnabled, ByVal modifyMode As Enums.ModifyMode, ByVal optionMode As Enums.OptionsMode, ByVal secracyMode As Enums.SecrecyMode, ByVal optionalN As Integer, ByVal optionalCount As Integer)
        If _baseConnected Then
            ResetPreviousQuestionType(Enums.QuestionType.Sequence)

            sequence = New SunVote.Sequence

            ' Caps the count at 10; for example 12 becomes 10 and 7 stays 7.
            optionalCount = IIf(optionalCount > 10, 10, optionalCount)


            sequence.let_BaseConnection(_baseConnection)
            sequence.ModifyMode = modifyMode
            sequence.OptionalN = optionalN
            sequence.StartMode = startMode
            sequence.OptionsMode = optionMode
            sequence.LessEnabled = lessEnabled
            sequence.SecrecyMode = secracyMode
            sequence.OptionalCount = optionalCount

            _isQuestionTypeSet = True

        End If
    End Sub

    Public Sub SetQuestionTypeToNumber(ByVal numberMode As Enums.NumberMode, ByVal startMode As Enums.StartMode, ByVal modifyMode As Enums.ModifyMode, ByVal secracyMode As Enums.SecrecyMode, ByVal min As Integer, ByVal max As Integer, ByVal defaultN As Integer)

        If _baseConnected Then
            ResetPreviousQuestionType(Enums.QuestionType.Number)

            number = New SunVote.Number

            number.let_BaseConnection(_baseConnection)
            number.Min = min
            number.Max = max
            number.Mode = numberMode
            number.ModifyMode = modifyMode
            number.SecrecyMode = secracyMode
            number.StartMode = startMode
            number.Default = defaultN

            _isQuestionTypeSet = True

        End If
    End Sub

    Public Sub SetQuestionTypeToRushAnswer(ByVal startMode As Enums.StartMode)
        If _baseConnected Then
            ResetPreviousQuestionType(Enums.QuestionType.RushAnswer)


            rushAnswer = New SunVote.RushAnswer

            rushAnswer.let_BaseConnection(_baseConnection)
            rushAnswer.StartMode = startMode

            _isQuestionTypeSet = True
        End If
    End Sub

    ''' <summary>
    ''' Only the key ID and text are stored here; they are handed to message.Start when polling
    ''' opens.
    ''' </summary>
    Public Sub SetQuestionTypeToMessage(ByVal startMode As Enums.StartMode, ByVal messageKeyID As String, ByVal messageTxt As String)
        If _baseConnected Then

            ResetPreviousQuestionType(Enums.QuestionType.Message)
            Me.messageKeyID = messageKeyID
            Me.messageTxt = messageTxt

            message = New SunVote.Message

            message.let_BaseConnection(_baseConnection)

            _isQuestionTypeSet = True
        End If
    End Sub

    ''' <summary>
    ''' Unless this object is Disconnected, it enables the question type and forces the status to
    ''' Enabled; then it records slideIndex as the session ID and starts the question. A
    ''' Disconnected base therefore never opens a poll.
    ''' </summary>
    Public Sub SendOpenPollingMessageToBase(ByVal maxValidAnswerNumber As Integer, ByVal slideIndex As String) Implements IBase.SendOpenPollingMessageToBase
        If BaseStatus <> Enums.BaseStatus.Disconnected Then
            _status = Enums.BaseStatus.Connected
            EnableQuestionType()
            _status = Enums.BaseStatus.Enabled
        End If

        If _status = Enums.BaseStatus.Enabled Then
            ' The session ID is stored on the shared Config, and every OnKeypadResponse raised
            ' after this carries it.
            Config.SessionID = slideIndex
            StartQuestionType(maxValidAnswerNumber)

            ' Set after StartQuestionType even when no question type is set and nothing was
            ' started.
            _isPollingOpened = True

        End If
    End Sub

    Public Sub SendClosePollingMessageToBase() Implements IBase.SendClosePollingMessageToBase

        ' StopQuestionType discards its own exceptions, so the flag below is always cleared.
        StopQuestionType()

        _isPollingOpened = False

    End Sub

    Public Sub RequestBaseInformation() Implements IBase.RequestBaseInformation
    End Sub

    Public Sub RequestBaseInformation(ByVal baseID As String)

        ' Uses _baseManage without creating it, so the base manager must already exist, for
        ' example from AddBaseManageHandlers or a forwarding call.
        _baseManage.GetModelInfo(baseID)

    End Sub

    Public Sub SetBaseIdentificationProperties(ByVal baseID As String, ByVal baseAddress As String) Implements IBase.SetBaseIdentificationProperties
    End Sub

    Public Sub SetGroups(ByVal objPollingGroup As PollingGroup) Implements IBase.SetGroups
    End Sub

End Class
