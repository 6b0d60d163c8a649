Namespace QuestionTypes

    ''' <summary>
    ''' A poll's question, as OpenPolling configures the MyVote and Enjoy bases with it. OpenPolling
    ''' with a poll ID replays the question stored for it by its class name.
    ''' </summary>
    Public MustInherit Class Question
        ''' <summary>
        ''' Every question kind carries StartMode. The subclasses differ only in the fields they
        ''' add.
        ''' </summary>
        Public StartMode As Enums.StartMode
    End Class

    ''' <summary>
    ''' Choice shares lessEnabled, ModifyMode, OptionMode, SecracyMode and OptionalN with Sequence,
    ''' and adds MaxOption and Options.
    ''' </summary>
    Public Class Choice
        Inherits Question
        Public lessEnabled As Enums.LessEnabled
        Public ModifyMode As Enums.ModifyMode
        Public OptionMode As Enums.OptionsMode
        Public SecracyMode As Enums.SecrecyMode
        Public MaxOption As Integer
        Public OptionalN As Integer
        Public Options As Integer
    End Class

    ''' <summary>
    ''' Grade has the ModifyMode and SecracyMode pair that Choice, Number and TrueFalse also carry,
    ''' plus NumericalGrade.
    ''' </summary>
    Public Class Grade
        Inherits Question
        Public ModifyMode As Enums.ModifyMode
        Public SecracyMode As Enums.SecrecyMode
        Public NumericalGrade As Integer
    End Class

    ''' <summary>
    ''' Adds no field, so StartMode is its whole configuration.
    ''' </summary>
    Public Class RushAnswer
        Inherits Question
    End Class

    ''' <summary>
    ''' Differs from Choice in carrying OptionalCount where Choice has MaxOption and Options.
    ''' </summary>
    Public Class Sequence
        Inherits Question
        Public lessEnabled As Enums.LessEnabled
        Public ModifyMode As Enums.ModifyMode
        Public OptionMode As Enums.OptionsMode
        Public SecracyMode As Enums.SecrecyMode
        Public OptionalN As Integer
        Public OptionalCount As Integer
    End Class

    ''' <summary>
    ''' Beyond StartMode it holds only SignInMode.
    ''' </summary>
    Public Class SignIn
        Inherits Question
        Public SignInMode As Enums.SignInMode
    End Class

    ''' <summary>
    ''' Nothing here checks that Min is at most Max or that DefaultN lies between them.
    ''' </summary>
    Public Class Number
        Inherits Question
        Public NumberMode As Enums.NumberMode
        Public ModifyMode As Enums.ModifyMode
        Public SecracyMode As Enums.SecrecyMode
        Public Min As Integer
        Public Max As Integer
        Public DefaultN As Integer
    End Class

    ''' <summary>
    ''' Its key ID and text are plain strings, while the other kinds hold their settings as enums
    ''' and integers.
    ''' </summary>
    Public Class Message
        Inherits Question
        Public MessgaeKeyID As String
        Public MessageTxt As String
    End Class

    ''' <summary>
    ''' Its ModifyMode and SecracyMode pair sits beside TrueFalseMode, as in Grade.
    ''' </summary>
    Public Class TrueFalse
        Inherits Question
        Public TrueFalseMode As Enums.TrueFalseMode
        Public ModifyMode As Enums.ModifyMode
        Public SecracyMode As Enums.SecrecyMode
    End Class

End Namespace
