''' <summary>
''' Holds one keypad answer as plain fields: the answer value, keypad number, serial and timestamp.
''' Only the serial is changed when it is set.
''' </summary>
Public Class Response
    Private _responseValue As String
    Private _keypadSerial As String
    Private _timestamp As Long
    Private _keypadID As Integer

    Public Sub New()

    End Sub

    Public Property ResponseValue() As String
        Get
            Return _responseValue
        End Get
        Set(ByVal value As String)
            _responseValue = value
        End Set
    End Property

    Public Property KeypadID() As Integer
        Get
            Return _keypadID
        End Get
        Set(ByVal value As Integer)
            _keypadID = value
        End Set
    End Property
    Public Property KeypadSerial() As String
        Get
            Return _keypadSerial
        End Get
        Set(ByVal value As String)
            Try
                ' The serial is stored as hexadecimal, left-padded with zeros to six digits. For
                ' example, "255" becomes "0000FF", and longer results are kept whole.
                _keypadSerial = Hex(value).PadLeft(6, "0"c)
            Catch
                ' Text that cannot be converted leaves the serial empty instead of throwing.
                _keypadSerial = ""
            End Try

        End Set
    End Property

    Public Property Timestamp() As Long
        Get
            Return _timestamp
        End Get
        Set(ByVal value As Long)
            _timestamp = value
        End Set
    End Property

End Class
