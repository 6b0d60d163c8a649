Imports System.IO

''' <summary>
''' Small helpers shared by the controller and the bases.
''' </summary>
Friend NotInheritable Class Utility

    ''' <summary>
    ''' Fills a new Response with the four arguments as given, without checking them.
    ''' </summary>
    Public Shared Function CreateVote(ByVal responseValue As String, ByVal keypadID As Long, ByVal keypadSerial As String, ByVal timestamp As Long) As Response
        Dim vote As New Response
        vote.ResponseValue = responseValue
        vote.KeypadID = keypadID
        vote.KeypadSerial = keypadSerial
        vote.Timestamp = timestamp
        Return vote
    End Function

    Public Shared Function GetAllSerialPorts() As String()
        Return Ports.SerialPort.GetPortNames()
    End Function

    Public Shared Function GetDirectoryName(ByVal filePath As String) As String
        Return Path.GetDirectoryName(filePath)
    End Function

    ''' <summary>
    ''' Each call gives a new random GUID in its 36-character hyphenated form.
    ''' </summary>
    Public Shared Function GetPollID() As String
        Return Guid.NewGuid().ToString()
    End Function

    ''' <summary>
    ''' Splits a MyVote base list into single base IDs: "1,3" gives 1 and 3, "1-4" gives 1 to 4.
    ''' </summary>
    Public Shared Function SplitString(ByVal baseList As String) As String()
        Dim baseIDs As New List(Of String)
        For Each part As String In baseList.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim range As String() = part.Split("-"c)
            ' A part with one dash is a range, so "2-4" adds 2, 3 and 4, while "4-2" adds nothing.
            ' If either side is not a number, CInt throws.
            If range.Length = 2 Then
                For baseID As Integer = CInt(range(0)) To CInt(range(1))
                    baseIDs.Add(baseID.ToString())
                Next
            Else
                ' Any other part, such as " 5" or "1-2-3", is kept as trimmed text and is not
                ' checked to be a number.
                baseIDs.Add(part.Trim())
            End If
        Next
        ' Duplicates are kept and order follows the input, so "1-2,2" gives 1, 2, 2.
        Return baseIDs.ToArray()
    End Function

End Class
