''' <summary>
''' Process-wide settings. LogTarget and LogDirectoryPath are set by the library's caller;
''' SessionID is the poll ID the bases tag their responses with.
''' </summary>
Public NotInheritable Class Config
    Public Shared SessionID As String = String.Empty
    Public Shared LogTarget As Enums.Target = Enums.Target.None
    Public Shared LogDirectoryPath As String = String.Empty
End Class
