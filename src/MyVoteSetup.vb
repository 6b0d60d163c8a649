Imports SunVote

''' <summary>
''' The construction of MyVote and the attaching of its handlers to the current question.
''' </summary>
Partial Friend Class MyVote

    ''' <summary>
    ''' Creates the connection, the managers and the lists, and attaches the handlers of the
    ''' connection, the managers and the reopen trigger.
    ''' </summary>
    Public Sub New(ByVal baseConnectionMode As Enums.MyVoteBaseType, ByVal baseID As String)
        _baseConnectionMode = baseConnectionMode
        _baseID = baseID
        _status = Enums.BaseStatus.Disconnected
        _voteList = New List(Of Response)
        connectedIDList = New List(Of String)
        enabledIDList = New List(Of String)
        reportedIDList = New List(Of String)
        previousQuestionType = Enums.QuestionType.None
        currentQuestionType = Enums.QuestionType.None

        _baseConnection = New BaseConnection
        _keypadManage = New KeypadManage

        BaseConnectionDelegate = AddressOf BaseConnection_BaseOnLine
        BaseModelInfoDelegate = AddressOf BaseManage_BaseModelInfo
        BaseConfigDelegate = AddressOf BaseManage_BaseConfig
        BasicFeatureDelegate = AddressOf BaseManage_BasicFeature
        MatchStatusDelegate = AddressOf BaseManage_MatchStatus
        BaseMatchModeDelegate = AddressOf BaseManage_MatchMode
        KeyConfigDelegate = AddressOf KeyManage_KeyConfig
        KeyModelInfoDelegate = AddressOf KeyManage_KeyModelInfo

        AddHandler _baseConnection.BaseOnLine, BaseConnectionDelegate
        AddBaseManageHandlers()
        AddHandler _keypadManage.KeyConfig, KeyConfigDelegate
        AddHandler _keypadManage.KeyModelInfo, KeyModelInfoDelegate
        AddHandler ReopenBaseConnection, AddressOf OpenBaseConnection

        AddToList()
    End Sub

    ''' <summary>
    ''' Choosing the same type again keeps the current handler; a change of type detaches the
    ''' handler of the old question, and the next Enable or open attaches the new one.
    ''' </summary>
    Private Sub ResetPreviousQuestionType(ByVal questionType As Enums.QuestionType)
        If _isQuestionTypeSet Then
            If currentQuestionType <> questionType Then
                SetKeyStatusHandler(False)
                previousQuestionType = currentQuestionType
                currentQuestionType = questionType
            End If
        Else
            previousQuestionType = Enums.QuestionType.None
            currentQuestionType = questionType
        End If
    End Sub

    ''' <summary>
    ''' Attaches the current question's key handler when a question type is set and the status is
    ''' not yet Enabled.
    ''' </summary>
    Private Sub EnableQuestionType()
        If _isQuestionTypeSet AndAlso BaseStatus <> Enums.BaseStatus.Enabled Then
            SetKeyStatusHandler(True)
            handlerAdded = True
        End If
    End Sub

    Private Sub DisableQuestionType()
        If _isQuestionTypeSet Then
            SetKeyStatusHandler(False)
            handlerAdded = False
        End If
    End Sub

    ''' <summary>
    ''' Detaches the current question's key handler and, when attach is True, attaches it again,
    ''' so that it is never attached twice.
    ''' </summary>
    Private Sub SetKeyStatusHandler(ByVal attach As Boolean)
        Select Case currentQuestionType
            Case Enums.QuestionType.SignIn
                RemoveHandler signIn.KeyStatus, AddressOf SignIn_KeyStatus
                If attach Then AddHandler signIn.KeyStatus, AddressOf SignIn_KeyStatus
            Case Enums.QuestionType.Choices
                RemoveHandler choices.KeyStatus, AddressOf Choices_KeyStatus
                If attach Then AddHandler choices.KeyStatus, AddressOf Choices_KeyStatus
            Case Enums.QuestionType.TrueFalse
                RemoveHandler trueFalse.KeyStatus, AddressOf TrueFalse_KeyStatus
                If attach Then AddHandler trueFalse.KeyStatus, AddressOf TrueFalse_KeyStatus
            Case Enums.QuestionType.Grade
                RemoveHandler grade.KeyStatus, AddressOf Grade_KeyStatus
                If attach Then AddHandler grade.KeyStatus, AddressOf Grade_KeyStatus
            Case Enums.QuestionType.Sequence
                RemoveHandler sequence.KeyStatus, AddressOf Sequence_KeyStatus
                If attach Then AddHandler sequence.KeyStatus, AddressOf Sequence_KeyStatus
            Case Enums.QuestionType.Number
                RemoveHandler number.KeyStatus, AddressOf Number_KeyStatus
                If attach Then AddHandler number.KeyStatus, AddressOf Number_KeyStatus
            Case Enums.QuestionType.RushAnswer
                RemoveHandler rushAnswer.KeyStatus, AddressOf RushAnswer_KeyStatus
                If attach Then AddHandler rushAnswer.KeyStatus, AddressOf RushAnswer_KeyStatus
            Case Enums.QuestionType.Message
                RemoveHandler message.KeyStatus, AddressOf Message_KeyStatus
                If attach Then AddHandler message.KeyStatus, AddressOf Message_KeyStatus
        End Select
    End Sub

End Class
