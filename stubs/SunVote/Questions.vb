' Stand-in for the SunVote SDK: the question types. A started question raises KeyStatus, on a
' thread of its own, once for each press of a keypad on the connection's on-line bases, until it
' is stopped.

Imports System.Threading

Public MustInherit Class Question

    Private _baseConnection As BaseConnection
    Private _stopped As Boolean = True

    Public Property StartMode As Integer
    Public Property ModifyMode As Integer
    Public Property SecrecyMode As Integer
    Public Property Mode As Integer

    Public Sub let_BaseConnection(ByVal connection As BaseConnection)
        _baseConnection = connection
    End Sub

    ''' <summary>
    ''' Returns 0 once the question is started.
    ''' </summary>
    Public Function Start() As Integer
        _stopped = False
        Dim presses As New Thread(Sub()
                                      Dim started As Date = Date.Now
                                      For Each key In _baseConnection.ActiveKeys()
                                          Thread.Sleep(20)
                                          If _stopped Then Exit For
                                          RaiseKeyStatus(key, (Date.Now - started).TotalSeconds)
                                      Next
                                  End Sub)
        presses.IsBackground = True
        presses.Start()
        Return 0
    End Function

    Public Sub [Stop]()
        _stopped = True
    End Sub

    Friend MustOverride Sub RaiseKeyStatus(ByVal key As BaseConnection.SimulatedKey, ByVal keyTime As Double)

End Class

''' <summary>
''' A question whose presses report their value and the time since the start.
''' </summary>
Public MustInherit Class TimedQuestion
    Inherits Question
    Public Event KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal keyValue As String, ByVal keyTime As Double)
    Friend Overrides Sub RaiseKeyStatus(ByVal key As BaseConnection.SimulatedKey, ByVal keyTime As Double)
        RaiseEvent KeyStatus(key.BaseID.ToString(), key.KeyID, key.Value, keyTime)
    End Sub
End Class

Public Class SignIn
    Inherits Question
    Public Event KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal valueType As Integer, ByVal keyValue As String)
    Friend Overrides Sub RaiseKeyStatus(ByVal key As BaseConnection.SimulatedKey, ByVal keyTime As Double)
        RaiseEvent KeyStatus(key.BaseID.ToString(), key.KeyID, Mode, key.Value)
    End Sub
End Class

Public Class Choices
    Inherits TimedQuestion
    Public Property LessEnabled As Integer
    Public Property Options As Integer
    Public Property OptionsMode As Integer
    Public Property OptionalN As Integer
End Class

Public Class TrueFalse
    Inherits TimedQuestion
End Class

Public Class Grade
    Inherits Question
    Public Property NumericalGrade As Integer
    Public Event KeyStatus(ByVal baseTag As String, ByVal keyID As Integer, ByVal keyValue As String)
    Friend Overrides Sub RaiseKeyStatus(ByVal key As BaseConnection.SimulatedKey, ByVal keyTime As Double)
        RaiseEvent KeyStatus(key.BaseID.ToString(), key.KeyID, key.Value)
    End Sub
End Class

Public Class Sequence
    Inherits TimedQuestion
    Public Property LessEnabled As Integer
    Public Property OptionsMode As Integer
    Public Property OptionalN As Integer
    Public Property OptionalCount As Integer
End Class

Public Class Number
    Inherits TimedQuestion
    Public Property Min As Integer
    Public Property Max As Integer
    Public Property [Default] As Integer
End Class

Public Class RushAnswer
    Inherits TimedQuestion
End Class

''' <summary>
''' Sends a text to one keypad, or to every keypad for an empty or 0 keypad ID; each keypad that
''' gets it reports send status 1.
''' </summary>
Public Class Message
    Inherits Question
    Private _keyID As Integer
    Public Event KeyStatus(ByVal keyID As Integer, ByVal sendStatus As Integer)

    Public Overloads Function Start(ByVal keyID As String, ByVal text As String) As Integer
        _keyID = If(String.IsNullOrEmpty(keyID), 0, CInt(keyID))
        Return Start()
    End Function

    Friend Overrides Sub RaiseKeyStatus(ByVal key As BaseConnection.SimulatedKey, ByVal keyTime As Double)
        If _keyID = 0 OrElse key.KeyID = _keyID Then RaiseEvent KeyStatus(key.KeyID, 1)
    End Sub
End Class
