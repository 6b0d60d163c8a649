Imports System.IO

''' <summary>
''' The licensed base serial numbers. For each app ID there may be a licence file, named after the
''' app ID with the extension .lic, in FolderPath; it lists one licensed serial number a line.
''' </summary>
Friend Class Licensing
    Public FolderPath As String = String.Empty
    Public versionAppID As New List(Of Integer)
    Public BaseSerialList As New List(Of String)
    ''' <summary>
    ''' The highest app ID whose licence file was found.
    ''' </summary>
    Public higherAppID As Integer = 0

    Public Sub LoadSerialNumbers()
        BaseSerialList.Clear()
        higherAppID = 0
        For Each appID As Integer In versionAppID
            Dim licenceFile As String = Path.Combine(FolderPath, appID & ".lic")
            If File.Exists(licenceFile) Then
                For Each line As String In File.ReadAllLines(licenceFile)
                    If line.Trim() <> String.Empty Then BaseSerialList.Add(line.Trim().ToUpper())
                Next
                higherAppID = Math.Max(higherAppID, appID)
            End If
        Next
    End Sub

End Class
