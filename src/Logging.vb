' Sends log text to the destination named by Config.LogTarget: either the Windows event log, or a
' log4net text log configured from an embedded resource the first time it is used. Log joins
' source, message and detail with spaces, and WriteLog then chooses the destination. Text logging
' points the appender named "APIAppender" at a file for the current day under
' Config.LogDirectoryPath.
Imports System.IO

Imports log4net

Friend NotInheritable Class Logging

#Region " Declerations For Log "

    ''' <summary>
    ''' Declared As Object, so Source and WriteEntry are bound at run time; the instance also serves
    ''' as the lock.
    ''' </summary>
    Private Shared EventLog As Object = New Diagnostics.EventLog
    Private Shared eventSource As String = "MelreTor"
    Private Shared TextLog As ILog = LogManager.GetLogger(eventSource)
    Private Shared IsConfigLoaded As Boolean = False
    Private Shared logDirPath As String = String.Empty
    Private Shared isFileNameChanged As Boolean = False

#End Region

#Region " Log Types "

    Public Shared Sub Log(ByVal source As String, ByVal message As String, ByVal detail As String, ByVal logType As Enums.LogType)

        If Config.LogTarget = Enums.Target.None Then Exit Sub
        WriteLog(String.Format("{0} {1} {2}", source, message, detail), logType)

    End Sub

    Private Shared Sub WriteLog(ByVal message As String, ByVal logType As Enums.LogType)

        Select Case Config.LogTarget
            Case Enums.Target.Logging
                WriteEventLog(message, logType)
            Case Enums.Target.Text
                WriteTextLog(message, logType)
            Case Enums.Target.XML
            Case Enums.Target.Database
        End Select

    End Sub

    Private Shared Sub WriteEventLog(ByVal message As String, ByVal LogType As Enums.LogType)

        Try
            SyncLock EventLog
                EventLog.Source = eventSource
                ' The cast goes by number, so Errors 1 becomes Error, Warning 2 Warning,
                ' Information 4 Information and Enhanced 8 SuccessAudit.
                EventLog.WriteEntry(message, CType(LogType, Diagnostics.EventLogEntryType))
            End SyncLock
        Catch ex As Exception
            ' This fallback write runs outside the lock, and if it throws too, the exception
            ' leaves WriteEventLog.
            EventLog.WriteEntry(ex.Message + ex.StackTrace.ToString, Diagnostics.EventLogEntryType.Error)
        End Try

    End Sub

    Private Shared Sub WriteTextLog(ByVal message As String, ByVal LogType As Enums.LogType)
        LoadConfigurator()

        ' With an empty directory path nothing is written, although LoadConfigurator has already
        ' run.
        If Not Config.LogDirectoryPath.Equals(String.Empty) Then
            SyncLock TextLog
                Select Case LogType
                    Case Enums.LogType.Errors
                        TextLog.Error(message)

                    Case Enums.LogType.Information
                        TextLog.Info(message)

                    Case Enums.LogType.Warning
                        TextLog.Warn(message)
                    ' Enhanced lands here and is not written.
                    Case Else

                End Select

            End SyncLock
        End If
    End Sub

    Private Shared Sub LoadConfigurator()
        ' The embedded configuration is applied once per process, guarded by IsConfigLoaded.
        If IsConfigLoaded = False Then
            Dim bytes = My.Resources.MelreTor
            Dim stream As New MemoryStream(bytes)
            log4net.Config.XmlConfigurator.Configure(stream)
            IsConfigLoaded = True
        End If

        ' A leading "file:\" in any letter case is removed and the shortened path is written back
        ' to Config, so "File:\C:\Logs" becomes "C:\Logs".
        If Config.LogDirectoryPath.ToLower.StartsWith("file:\") Then
            Config.LogDirectoryPath = Config.LogDirectoryPath.Substring("file:\".Length)
        End If
        Logging.logDirPath = Config.LogDirectoryPath & "\MelreTorLog"

        ' Month and day are not zero-padded, so the name carries one-digit parts for early months
        ' and days.
        Dim LogFileName As String = logDirPath & "\MelreTorLog" & "_" & System.DateTime.Now.Year.ToString() & "-" & System.DateTime.Now.Month.ToString & "-" & System.DateTime.Now.Day.ToString & ".txt"

        ' Or evaluates both sides, so the file name is set on the first call and again on any
        ' later call where that day's file does not exist yet.
        If My.Computer.FileSystem.FileExists(LogFileName) = False Or isFileNameChanged = False Then
            ChangeLogFileName("APIAppender", LogFileName)
            isFileNameChanged = True
        End If

    End Sub

    Private Shared Sub ChangeLogFileName(ByVal appenderName As String, ByVal newFileName As String)

        Dim repository As log4net.Repository.ILoggerRepository

        ' Gets the log repository of the AppDomain.
        repository = LogManager.GetRepository()
        ' Gets all appenders in the repository.
        For Each appender As log4net.Appender.IAppender In repository.GetAppenders()
            ' Checks if this appender is the one to change.
            If appender.Name.CompareTo(appenderName) = 0 AndAlso TypeOf appender Is log4net.Appender.FileAppender Then
                ' Changes the file name of this appender.
                CType(appender, log4net.Appender.FileAppender).File = newFileName
                ' ActivateOptions applies the new File value; when no appender matches, nothing
                ' changes.
                CType(appender, log4net.Appender.FileAppender).ActivateOptions()
                Exit For
            End If
        Next

    End Sub

#End Region

End Class
