Option Explicit On
Option Strict On

Imports System.Reflection
Imports System.Xml
Imports System.IO
Imports System.Text

''' <summary>
''' Collects each session's XML in Shared buffers and writes them as one Sessions document when
''' WriteXMLToFileStream is called. Because the state is Shared, every caller adds to the same
''' document.
''' </summary>
Friend NotInheritable Class XMLManager
    Private sessionID As String = String.Empty

    Public Sub New()

    End Sub

    ''' <summary>
    ''' This method creats XML from given response list object
    ''' </summary>
    ''' <param name="sessionID"></param>
    ''' <param name="responseList"></param>
    ''' <remarks></remarks>
    Public Shared Sub WriteToMemory(ByVal sessionID As String, ByVal responseList As List(Of Response))
        Dim strXML As New StringBuilder()

        ' Example: three responses give Count="3", and an empty list gives Count="0" with no
        ' Response elements.
        strXML.Append("<Responses Count=""" & responseList.Count & """>" + Environment.NewLine)
        strXML.Append(CreateXMLForResponse(responseList))
        strXML.Append("</Responses>" + Environment.NewLine)

        CreateXML(sessionID, strXML)

    End Sub

    ''' <summary>
    ''' xmlData holds text moved out of xmlStringBuilder when it would pass MaxCapacity. Together
    ''' the two hold the document so far.
    ''' </summary>
    Private Shared xmlData As String = String.Empty
    Private Shared xmlStringBuilder As New StringBuilder()


    ''' <summary>
    ''' Convert the string builder in to xml file.
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <remarks></remarks>
    Friend Shared Sub WriteXMLToFileStream(ByVal filePath As String)
        Try
            'Checks If the xml string builder is empty
            If (xmlData.Equals(String.Empty) AndAlso xmlStringBuilder.Length = 0) Then
                ' Nothing is written when no session was recorded since the last flush.
                Return
            End If
            'Checks xml file path exist or not
            If (Not filePath.Equals(String.Empty)) AndAlso My.Computer.FileSystem.DirectoryExists(Utility.GetDirectoryName(filePath)) Then
                ' The closing Sessions tag is added only at write time, and the file is
                ' overwritten instead of appended to.
                Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Writing Votes to XML File", String.Empty, Enums.LogType.Information)
                'Write the string builder contnent to xml file
                My.Computer.FileSystem.WriteAllText(filePath, (xmlData + xmlStringBuilder.ToString() + Environment.NewLine) + "</Sessions>", False)
                Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Done Writing Votes to XML File", String.Empty, Enums.LogType.Information)
            Else
                Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - XML File Path Does Not Exist", String.Empty, Enums.LogType.Information)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            'Empty the StringBuilder
            xmlData = String.Empty
            ' The buffers are emptied even when the directory is missing or the write throws, so
            ' those sessions are not kept for a later try.
            xmlStringBuilder = New StringBuilder()
        End Try
    End Sub

    ''' <summary>
    ''' This Method creates XML from StringBuilder
    ''' </summary>
    ''' <param name="sessionID"></param>
    ''' <param name="strXMLPort"></param>
    ''' <remarks></remarks>
    Private Shared Sub CreateXML(ByVal sessionID As String, ByVal strXMLPort As StringBuilder)
        Dim strXML As New StringBuilder()

        strXML.Append("<Session ID=""" + sessionID + """>" + Environment.NewLine)
        strXML.Append(strXMLPort)
        strXML.Append("</Session>" + Environment.NewLine)

        WriteXMLToMemory(strXML)

    End Sub

    ''' <summary>
    ''' This method writes XML to memory from StringBuilder
    ''' </summary>
    ''' <param name="strXML"></param>
    ''' <remarks></remarks>
    Private Shared Sub WriteXMLToMemory(ByVal strXML As StringBuilder)
        'Checks if the StringBufer capacity gets completed or not if completed copy it to xmlData variable.
        If (xmlStringBuilder.Length = 0) AndAlso xmlData.Equals(String.Empty) Then
            ' The declaration and the opening Sessions tag are written only when both buffers are
            ' empty, which means the first session after start or after a flush.
            xmlStringBuilder.Append(("<?xml version=""1.0""?>" + Environment.NewLine + "<Sessions>"))
        End If
        ' StringBuilder's default MaxCapacity is Int32.MaxValue, so this move to xmlData happens
        ' only for very large output.
        If ((strXML.Length + xmlStringBuilder.Length) > xmlStringBuilder.MaxCapacity) Then
            xmlData = (xmlData + xmlStringBuilder.ToString())
            xmlStringBuilder = New StringBuilder()
        End If
        xmlStringBuilder.Append(Environment.NewLine)
        xmlStringBuilder.Append(strXML)
    End Sub

    Private Shared Function CreateXMLForResponse(ByVal voteList As List(Of Response)) As StringBuilder
        Dim strParentChildXML As New StringBuilder()
        For Each voteObj As Response In voteList

            strParentChildXML.Append("<Response>" + Environment.NewLine)

            strParentChildXML.Append("<KeypadID>" & voteObj.KeypadID & "</KeypadID>" + Environment.NewLine)

            strParentChildXML.Append("<KeypadSerial>" + voteObj.KeypadSerial + "</KeypadSerial>" + Environment.NewLine)

            ' The element name is written as ReponseValue, so changing it changes the file format.
            ' The value is escaped, so an ampersand or angle bracket in it keeps the file well formed.
            strParentChildXML.Append("<ReponseValue>" + Security.SecurityElement.Escape(voteObj.ResponseValue) + "</ReponseValue>" + Environment.NewLine)

            strParentChildXML.Append("<Timestamp>" & voteObj.Timestamp & "</Timestamp>" + Environment.NewLine)

            strParentChildXML.Append("</Response>" + Environment.NewLine)

        Next

        Return strParentChildXML

    End Function

End Class
