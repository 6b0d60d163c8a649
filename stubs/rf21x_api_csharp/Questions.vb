' Stand-in for the rf21x SDK: the question types. The simulated bases answer every started
' question alike, so a question only holds its settings and whether it is started.

Public MustInherit Class Question
    Public Property StartMode As Integer
    Public Property IsStarted As Boolean

    Public Sub Start()
        IsStarted = True
    End Sub

    Public Sub [Stop]()
        IsStarted = False
    End Sub
End Class

Public Class Choice
    Inherits Question
    Public Property LessEnabled As Integer
    Public Property Options As Integer
    Public Property ModifyMode As Integer
    Public Property OptionMode As Integer
    Public Property OptionalN As Integer
End Class

Public Class TrueFalse
    Inherits Question
    Public Property TrueFalseMode As Integer
    Public Property ModifyMode As Integer
    Public Property SecracyMode As Integer
End Class

Public Class Grade
    Inherits Question
    Public Property NumericalGrade As Integer
    Public Property ModifyMode As Integer
    Public Property SecracyMode As Integer
End Class

Public Class Sequence
    Inherits Question
    Public Property ModifyMode As Integer
    Public Property OptionalN As Integer
    Public Property OptionsMode As Integer
    Public Property LessEnabled As Integer
    Public Property SecracyMode As Integer
    Public Property OptionalCount As Integer
End Class

Public Class Number
    Inherits Question
    Public Property Min As Integer
    Public Property Max As Integer
    Public Property NumberMode As Integer
    Public Property ModifyMode As Integer
    Public Property SecracyMode As Integer
End Class

Public Class RushAnswer
    Inherits Question
End Class

Public Class SignIn
    Inherits Question
    Public Property SignInMode As Integer
End Class

Public Class TextMessage
    Inherits Question
    Public Property MsgMaxLength As Integer
End Class
