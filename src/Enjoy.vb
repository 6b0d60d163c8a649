' Wraps one rf21x_api_Base connection that serves several HID bases: it connects each base it
' finds on a short-lived STA thread, keeps each base's keypad ID range in a hidden text file, and
' turns key presses into Response votes and OnKeypadResponse events. Every connect path sets
' _deviceType, _port, _minID and _maxID before starting ConnectLocal, because ConnectLocal reads
' those fields rather than its argument, and its result comes back through connectLocalReturnVal
' once Join returns. A SetQuestionTypeTo method must run before Enable or
' SendOpenPollingMessageToBase will attach the key handler. SendOpenPollingMessageToBase starts
' the question and the polling thread, and SendClosePollingMessageToBase stops both. Plug and
' unplug events keep connectedIDList, enabledIDList and pubListConnectedEnjoyDevices in step, and
' the shared portList lets IsVoteReceived check the votes of every instance added to it.
Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>
''' Drives one or more Enjoy bases through a single rf21x_api_Base connection. connectedIDList holds
''' the bases that connected, and enabledIDList holds those whose key presses become votes. Each
''' base's keypad ID range is kept in a hidden text file under CommonApplicationData\Dorravo.
''' </summary>
Class Enjoy
    Implements IBase

    Public Event OnBaseAcknowledge As IBase.OnBaseAcknowledgeEventHandler Implements IBase.OnBaseAcknowledge
    Public Event OnBaseProperties As IBase.OnBasePropertiesEventHandler Implements IBase.OnBaseProperties
    Public Event OnKeypadResponse As IBase.OnKeypadResponseEventHandler Implements IBase.OnKeypadResponse
    ' Connection object for New rf21x_api_csharp.RF21x_Enjoy_Base
    Private apiBaseConnection As rf21x_api_csharp.rf21x_api_Base = Nothing
    Private _deviceType As String = Nothing ' rf219 / rf219
    Private _port As String = Nothing ' local port, hid port or serial port
    ''' <summary>
    ''' The default range of 1 to 500 holds only until a matching line in the range file or a
    ''' ConnectBase call replaces it. A base with no line of its own connects with whatever range
    ''' the previous base left here.
    ''' </summary>
    Private _maxID As Integer = 500
    Private _minID As Integer = 1
    Private _baseConnectionMode As Enums.EnjoyBaseType
    Private _baseDeviceType As Enums.EnjoyDeviceType
    Private _baseID As String = Nothing
    Private _baseIP As String = "hid://"
    ''' <summary>
    ''' Read and written through the BaseStatus property, except in OnEnjoyDevicesDisconnected,
    ''' which sets Disconnected here directly once the last base is gone.
    ''' </summary>
    Private _status As Enums.BaseStatus = Enums.BaseStatus.Disconnected
    ''' <summary>
    ''' Set True by any successful connect path and back to False by DisConnect; most
    ''' SetQuestionTypeTo methods do nothing while it is False.
    ''' </summary>
    Public _baseConnected As Boolean = False ' to check whether RF219Enjoy base got connected or not
    Public _enjoyBaseConnected As Boolean = False ' to check whether RF219Enjoy base got enabled in DORRAVO Screen or not
    ''' <summary>
    ''' Becomes True the first time any SetQuestionTypeTo method completes, and nothing in this
    ''' class sets it back to False. Enable, EnableQuestionType, StartQuestionType and
    ''' StopQuestionType all do nothing until it is True.
    ''' </summary>
    Private _isEnjoyQuestionTypeSet As Boolean = False
    Private _isPollingOpened As Boolean = False
    Private _serialNumber As String
    ''' <summary>
    ''' EnjoyKeyStatus appends to this list on the library's event thread inside SyncLock _voteList,
    ''' and VoteList hands out this same instance.
    ''' </summary>
    Private _voteList As List(Of Response) = New List(Of Response)()
    ''' <summary>
    ''' Shared by all instances and created on the first AddToList call; IsVoteReceived reads it, so
    ''' it stays Nothing until some instance has connected.
    ''' </summary>
    Friend Shared portList As List(Of Enjoy)
    ''' <summary>
    ''' Shared and replaced as a whole each time Connect() runs, so it always holds the result of
    ''' the latest scan, whichever instance ran it.
    ''' </summary>
    Public Shared enjoyDevicesCollection As New List(Of rf21x_api_csharp.EnjoyEventArgs)


    Private handlerAdded As Boolean = False
    Private trd As Threading.Thread
    Private messageTxt As String
    Private messageKeyID As String

    ' Question types Declaration and initialization
    Private previousQuestionType As Enums.QuestionType = Enums.QuestionType.None
    ''' <summary>
    ''' Chooses which of the question objects below StartQuestionType and StopQuestionType act on;
    ''' only ResetPreviousQuestionType and two of the setters assign it.
    ''' </summary>
    Private currentQuestionType As Enums.QuestionType = Enums.QuestionType.None
    ''' <summary>
    ''' At most one of these objects is used at a time, the one matching currentQuestionType;
    ''' ResetPreviousQuestionType sets the previous one to Nothing when the type changes.
    ''' </summary>
    Private rushAnswer As rf21x_api_csharp.RushAnswer
    Private number As rf21x_api_csharp.Number
    Private sequence As rf21x_api_csharp.Sequence
    Private grade As rf21x_api_csharp.Grade
    Private SignIn As rf21x_api_csharp.SignIn
    Private choices As rf21x_api_csharp.Choice
    Private trueFalse As rf21x_api_csharp.TrueFalse
    Private message As rf21x_api_csharp.TextMessage

    ' Lists to keep track active and enabled clickers
    Private connectedIDList As New List(Of String)
    ''' <summary>
    ''' A key press counts only if its HIDSN is in enabledIDList; connectedIDList holds the device
    ''' instance IDs that connected, and Enable copies from it into enabledIDList.
    ''' </summary>
    Private enabledIDList As New List(Of String)
    Private responseList As New List(Of String)
    Private countZero As Integer = 0

    ''' <summary>
    ''' Written by ConnectLocalCompletedCallback on the worker thread and read by the caller after
    ''' Join; each caller resets it to False so a later connect does not see a stale True.
    ''' </summary>
    Dim connectLocalReturnVal As Boolean = False 'To control threading
    ''' <summary>
    ''' Devices added by AddEnjoyDevice and by the plug-in handler; the unplug handler looks a
    ''' device up here by DeviceInstanceID, and repeated adds of one device are not removed here, so
    ''' Find returns the first match.
    ''' </summary>
    Public pubListConnectedEnjoyDevices As New List(Of rf21x_api_csharp.EnjoyEventArgs)

    ''' <summary>
    ''' ConnectLocal reports through this delegate, so the library's Boolean result ends up in
    ''' connectLocalReturnVal.
    ''' </summary>
    Private connectLocalCompletedDelegate As ConnectLocalCompleted = AddressOf ConnectLocalCompletedCallback
    Private setKeypadIDCompletedDelegate As ConnectLocalCompleted = AddressOf SetKeypadIDCompletedCallback


    ''' <summary>
    ''' Raised by the unplug handler with 0 as the ID and the serial read just before the base was
    ''' force-disconnected.
    ''' </summary>
    Public Event OnBaseDisconnect(ByVal baseID As Long, ByVal baseSerial As String)

    Public Property BaseStatus() As Enums.BaseStatus Implements IBase.BaseStatus
        Get
            Return _status
        End Get
        Set(ByVal value As Enums.BaseStatus)
            _status = value
        End Set
    End Property

    ReadOnly Property IsPollingOpened() As Boolean Implements IBase.IsPollingOpened
        Get
            Return _isPollingOpened
        End Get
    End Property

    ''' <summary>
    ''' Returns a fresh PollingGroup on each call, so changes a caller makes to the result are not
    ''' kept.
    ''' </summary>
    ReadOnly Property KeypadPollingGroups() As PollingGroup Implements IBase.KeypadPollingGroups
        Get
            Return New PollingGroup()
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String Implements IBase.SerialNumber
        Get
            Return _serialNumber
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so a reader shares it with the key handler that appends
    ''' to it under SyncLock _voteList.
    ''' </summary>
    Public ReadOnly Property VoteList() As List(Of Response) Implements IBase.VoteList
        Get
            Return _voteList
        End Get
    End Property

    Public Property BaseID() As String
        Get
            Return _baseID
        End Get
        Set(ByVal value As String)
            _baseID = value
        End Set
    End Property

    ReadOnly Property BaseIP() As String
        Get
            Return _baseIP
        End Get
    End Property

    ''' <summary>
    ''' Only stores the mode and device type; no connection object is created until a connect method
    ''' or SetKeypadID runs.
    ''' </summary>
    Public Sub New(ByVal baseConnectionMode As Enums.EnjoyBaseType, ByVal baseDeviceType As Enums.EnjoyDeviceType)
        _baseConnectionMode = baseConnectionMode
        _baseDeviceType = baseDeviceType
    End Sub

    ''' <summary>
    ''' Runs Connect() and, if any base connected, registers every base from the latest scan in
    ''' pubListConnectedEnjoyDevices and raises OnBaseProperties with its serial. Bases that failed
    ''' to open are included too, because the loop walks enjoyDevicesCollection rather than
    ''' connectedIDList. Returns False when Connect() fails or an exception is caught, since the
    ''' function value is never set on those paths.
    ''' </summary>
    Public Function ConnectAll() As Boolean
        Try
            Dim baseSerial As String = String.Empty
            If Connect() Then
                For Each itm As rf21x_api_csharp.EnjoyEventArgs In enjoyDevicesCollection
                    If AddEnjoyDevice(itm) Then
                        baseSerial = String.Empty
                        ' baseSerial is cleared before each read so one base's serial cannot carry
                        ' into the next base's OnBaseProperties event.
                        apiBaseConnection.ReadDeviceSerialNumber(itm.DeviceInstanceID, baseSerial, False)
                        SetEnjoyDeviceInfo(itm.DeviceInstanceID, 0, 1, 1, 0, baseSerial)
                    End If
                Next
                ConnectAll = True
            End If

        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Scans for bases, then for each one loads its keypad range from the file and opens it on an
    ''' STA thread that this method waits on. Returns True if at least one base opened.
    ''' connectedIDList then holds the opened IDs, and _baseID holds the last one.
    ''' </summary>
    Function Connect() As Boolean Implements IBase.Connect
        Connect = False ' initialize the value to false for base connection status
        Try
            If apiBaseConnection Is Nothing Then
                apiBaseConnection = New rf21x_api_csharp.rf21x_api_Base
            End If

            ' Detach event in case there are previously attached events
            RemoveHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            RemoveHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected

            ' Attach necessary event
            AddHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            AddHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected

            ' Clearing first means connectedIDList reflects only this scan, so a base opened in an
            ' earlier call and not found now drops out.
            connectedIDList.Clear()

            ' To set the default connection mode and device type, untill the settings is read filly. Because this session for connection is still not yet read from the settings(.xml) file.
            If _baseConnectionMode = Enums.EnjoyBaseType.HID Then
                _port = "hid://" ' to set the default connection "hid://"
            End If
            If _baseDeviceType = Enums.EnjoyDeviceType.rf219 Then
                _deviceType = "rf219" ' to set the default device type to "rf219".
            End If

            ' To connect all base
            enjoyDevicesCollection = GetConnectedEnjoyBases()

            Dim BaseConnected As Boolean = False

            ' enjoyDevicesCollection is empty when no HID serial was found, and the loop below
            ' then does nothing and Connect stays False.
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, "Enjoy Base attached:  " & enjoyDevicesCollection.Count, "", Enums.LogType.Information)

            ' The same folder and file name are used by ConnectBase, which writes the file, and by
            ' the plug-in handler, which reads it.
            Dim DorravoDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Dorravo"
            Dim rangeFilePath As String = System.IO.Path.Combine(DorravoDir, "EnjoyKeypadIDMinMaxRanges")

            For Each enjoyDevice As rf21x_api_csharp.EnjoyEventArgs In enjoyDevicesCollection

                Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, "Enjoy Base Found:  " & enjoyDevice.DeviceInstanceID, "", Enums.LogType.Information)

                _port = enjoyDevice.DeviceInstanceID
                If File.Exists(rangeFilePath) Then
                    Using sr As New StreamReader(rangeFilePath)
                        While (Not sr.EndOfStream)
                            Dim str As String = sr.ReadLine()
                            Dim words() As String = str.Split(",")
                            If words(0).Equals("EnjoyBaseHid=" & _port) Then
                                ' The strings left after removing the prefixes become Integers by
                                ' implicit conversion; a non-number, or a line with fewer than
                                ' three comma fields, throws and ends the whole loop at the outer
                                ' Catch.
                                _minID = words(1).Replace("MinID=", "")
                                _maxID = words(2).Replace("MaxID=", "")
                            End If
                        End While
                        sr.Close()
                    End Using
                End If

                ' The thread is started with no argument, so ConnectLocal gets Nothing and uses
                ' the _port set above; Join makes the loop open one base at a time, in scan order.
                Dim myThread As New System.Threading.Thread(AddressOf ConnectLocal)
                myThread.IsBackground = True
                myThread.SetApartmentState(System.Threading.ApartmentState.STA)
                Dim baseSerial As String = String.Empty

                myThread.Start()

                myThread.Join()
                ' Only this flag tells success from failure, because the library's result arrives
                ' solely through ConnectLocalCompletedCallback.
                If connectLocalReturnVal = True Then
                    connectLocalReturnVal = False

                    Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, "Enjoy Base Connected:  " & enjoyDevice.DeviceInstanceID, "", Enums.LogType.Information)

                    _baseConnected = True
                    BaseStatus = Enums.BaseStatus.Connected
                    Connect = True
                    ' Each opened base overwrites _baseID, so after the loop it names the last
                    ' base that opened.
                    _baseID = enjoyDevice.DeviceInstanceID
                    connectedIDList.Add(enjoyDevice.DeviceInstanceID) ' to keep track of all connected base id.
                    BaseConnected = True
                Else
                    Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - unable to connect/Open Base:" & enjoyDevice.DeviceInstanceID, String.Empty, Enums.LogType.Information)

                End If
            Next
            ' AddToList runs once per successful call, not once per base; repeated calls can put
            ' this instance into portList more than once.
            If BaseConnected Then
                AddToList()
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Opens the one base at portAddress with the range already held in _minID and _maxID; unlike
    ''' Connect(), it reads no range file. On success it records the ID once in connectedIDList,
    ''' registers it in pubListConnectedEnjoyDevices, and raises OnBaseProperties with the serial
    ''' read from the base.
    ''' </summary>
    Function Connect(ByVal portAddress As String) As Boolean
        Connect = False ' initialize the value to false for base connection status
        Try
            If apiBaseConnection Is Nothing Then
                apiBaseConnection = New rf21x_api_csharp.rf21x_api_Base
            End If

            ' Detach event in case there are previously attached events
            RemoveHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            RemoveHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected

            ' Attach necessary event
            AddHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            AddHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected

            ' To set the default connection mode and device type, untill the settings is read filly. Because this session for connection is still not yet read from the settings(.xml) file.
            If _baseConnectionMode = Enums.EnjoyBaseType.HID Then
                ' The port is set only in HID mode; otherwise ConnectLocal uses whatever _port an
                ' earlier call left.
                _port = portAddress ' to set the connection port
            End If
            If _baseDeviceType = Enums.EnjoyDeviceType.rf219 Then
                _deviceType = "rf219" ' to set the default device type to "rf219".
            End If

            ' ConnectLocal must see the fields set above, so they are assigned before Start and
            ' read back only after Join.
            Dim myThread As New System.Threading.Thread(AddressOf ConnectLocal)
            myThread.IsBackground = True
            myThread.SetApartmentState(System.Threading.ApartmentState.STA)

            myThread.Start()
            myThread.Join()
            If connectLocalReturnVal = True Then
                connectLocalReturnVal = False
                _baseConnected = True
                BaseStatus = Enums.BaseStatus.Connected
                Connect = True

                ' The Contains check keeps a base that is opened twice from appearing twice in
                ' connectedIDList, which Enable(portAddress) compares against enabledIDList by
                ' count.
                If Not (connectedIDList.Contains(portAddress)) Then connectedIDList.Add(portAddress)
                AddToList()
                Dim enjoyDevice As New rf21x_api_csharp.EnjoyEventArgs
                enjoyDevice.DeviceInstanceID = portAddress

                ' AddEnjoyDevice returns True unless adding to the list throws, so in practice
                ' OnBaseProperties is raised for every base this method opens.
                If AddEnjoyDevice(enjoyDevice) Then
                    Dim baseSerial As String = String.Empty
                    apiBaseConnection.ReadDeviceSerialNumber(enjoyDevice.DeviceInstanceID, baseSerial, False)
                    SetEnjoyDeviceInfo(enjoyDevice.DeviceInstanceID, 0, 1, 1, 0, baseSerial)

                End If
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Opens one base with a given device type and keypad ID range, first saving that range to the
    ''' hidden range file so later Connect() calls and replugs reuse it. The file has one line per
    ''' port in the form "EnjoyBaseHid=&lt;port&gt;,MinID=&lt;n&gt;,MaxID=&lt;n&gt;". A port's
    ''' existing line is rewritten in place; a new port gets a line added at the end. Returns True
    ''' only when the library connect succeeds.
    ''' </summary>
    Function ConnectBase(ByVal deviceType As Enums.EnjoyDeviceType, ByVal portAddress As String, ByVal minID As Integer, ByVal maxID As Integer) As Boolean
        ConnectBase = False
        Try
            If apiBaseConnection Is Nothing Then
                apiBaseConnection = New rf21x_api_csharp.rf21x_api_Base
            End If

            ' Detach event in case there are previously attached events
            RemoveHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            RemoveHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected

            ' Attach necessary event
            AddHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            AddHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected

            ' To set the default connection mode and device type, untill the settings is read filly. Because this session for connection is still not yet read from the settings(.xml) file.
            If _baseConnectionMode = Enums.EnjoyBaseType.HID Then
                _port = portAddress ' to set the connection port
            End If
            ' A deviceType other than these three leaves _deviceType as it was from an earlier
            ' call.
            If deviceType = Enums.EnjoyDeviceType.rf219 Then
                _deviceType = "rf219" ' to set the device type to "rf219".
            ElseIf deviceType = Enums.EnjoyDeviceType.rf218 Then
                _deviceType = "rf218" ' to set the device type to "rf218".
            ElseIf deviceType = Enums.EnjoyDeviceType.rf217 Then
                _deviceType = "rf217" ' to set the device type to "rf217".
            End If
            ' The range is stored before the file write and the connect, so ConnectLocal uses
            ' these values even if writing the file throws partway.
            _minID = minID
            _maxID = maxID

            ' START - Create and modify as well
            Dim DorravoDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Dorravo"

            ' create the project directory to store xml settings
            If Not Directory.Exists(DorravoDir) Then
                Directory.CreateDirectory(DorravoDir)
            End If
            ' rangeLines collects every line, edited or not, so the file can be rewritten whole
            ' when this port already has an entry.
            Dim rangeFilePath As String = System.IO.Path.Combine(DorravoDir, "EnjoyKeypadIDMinMaxRanges")
            Dim str As String
            Dim words() As String
            Dim rangeLines As New List(Of String)
            Dim ToCreate As Boolean = True
            ' With no file at all, the Else branch creates it with this port's single line.
            If File.Exists(rangeFilePath) Then
                Using sr As New StreamReader(rangeFilePath)
                    While (Not sr.EndOfStream)
                        str = sr.ReadLine()
                        words = str.Split(",")
                        If words(0).Equals("EnjoyBaseHid=" & portAddress) Then
                            ToCreate = False
                            str = str.Replace(words(1), "MinID=" & minID)
                            str = str.Replace(words(2), "MaxID=" & maxID)
                        End If
                        rangeLines.Add(str)
                    End While
                    sr.Close()
                    ' The reader is closed before the file is appended to or replaced, so the
                    ' writes below do not compete with the open read handle.
                    If ToCreate Then
                        Dim fileWriter As System.IO.StreamWriter = File.AppendText(rangeFilePath)
                        fileWriter.WriteLine("EnjoyBaseHid=" & portAddress & ",MinID=" & minID & ",MaxID=" & maxID)
                        System.IO.File.SetAttributes(rangeFilePath, System.IO.FileAttributes.Hidden)
                        fileWriter.Close()
                    Else
                        ' File.WriteAllLines opens with FileMode.Create, which fails on an
                        ' existing hidden file, so the file is deleted first and set hidden again
                        ' after writing.
                        File.Delete(rangeFilePath)
                        System.IO.File.WriteAllLines(rangeFilePath, rangeLines.ToArray)
                        System.IO.File.SetAttributes(rangeFilePath, System.IO.FileAttributes.Hidden)
                    End If
                End Using
            Else
                ' First use: the file is created, written and closed before being hidden, as in
                ' the other branches.
                Dim textToStore As System.IO.StreamWriter = File.CreateText(rangeFilePath)
                textToStore.WriteLine("EnjoyBaseHid=" & portAddress & ",MinID=" & minID & ",MaxID=" & maxID)
                textToStore.Close()
                System.IO.File.SetAttributes(rangeFilePath, System.IO.FileAttributes.Hidden)
            End If
            ' END - Create and modify as well

            Dim myThread As New System.Threading.Thread(AddressOf ConnectLocal)
            ' The thread runs and is joined only after the file work, so a failure writing the
            ' file skips the connect entirely through the Catch.
            myThread.IsBackground = True
            myThread.SetApartmentState(System.Threading.ApartmentState.STA)

            myThread.Start()
            myThread.Join()
            ' The ID is recorded only on success, so a base that fails to open never reaches
            ' connectedIDList or portList here.
            If connectLocalReturnVal = True Then
                connectLocalReturnVal = False
                _baseConnected = True
                BaseStatus = Enums.BaseStatus.Connected
                If Not (connectedIDList.Contains(portAddress)) Then connectedIDList.Add(portAddress)
                AddToList()
                ConnectBase = True
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Sets the mode and device type and then runs Connect(), which scans and reads ranges again.
    ''' This method calls AddToList after Connect() has already done so on success, so one call can
    ''' add this instance to portList twice.
    ''' </summary>
    Sub Connect(ByVal baseConnectionMode As Enums.EnjoyBaseType, ByVal baseDeviceType As Enums.EnjoyDeviceType)
        Try
            If apiBaseConnection Is Nothing Then
                apiBaseConnection = New rf21x_api_csharp.rf21x_api_Base
            End If

            ' Detach event in case there are previously attached events
            RemoveHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            RemoveHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected

            ' Attach necessary event
            AddHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            AddHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected
            _baseConnectionMode = baseConnectionMode
            _baseDeviceType = baseDeviceType
            ' The Boolean result of Connect() is dropped here; callers must check BaseStatus or
            ' _baseConnected instead.
            Connect()
            AddToList()
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the plug and unplug handlers, disconnects through the library, and stops any
    ''' running question and polling. If no connection object exists, the Disconnect call throws,
    ''' the Catch logs it, and the status stays as it was.
    ''' </summary>
    Sub DisConnect() Implements IBase.DisConnect
        Try
            If Not apiBaseConnection Is Nothing Then
                RemoveHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
                RemoveHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected
            End If

            ' Runs before SendClosePollingMessageToBase, so the question Stop calls there happen
            ' after the library has disconnected.
            apiBaseConnection.Disconnect()

            ' The enjoy base used here also need to be stopped for polling. Otherwise it keeps polling!
            SendClosePollingMessageToBase()

            ' These run only if nothing above threw, so a failed disconnect leaves the status
            ' unchanged.
            _baseConnected = False
            BaseStatus = Enums.BaseStatus.Disconnected
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Drops one base through the library without touching connectedIDList, enabledIDList or
    ''' BaseStatus; callers must keep those in step themselves.
    ''' </summary>
    Sub DisConnect(ByVal portAddress As String)
        Try
            apiBaseConnection.DisconnectSingleBase(portAddress)
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    'This is used to enable base
    Sub Enable() Implements MelreTor.IBase.Enable
        ' Enables every connected base by copying connectedIDList into enabledIDList, even when no
        ' question type is set yet; the key handler and the Enabled status follow only once a type
        ' has been set.
        Try
            enabledIDList.Clear()
            For Each item As String In connectedIDList
                enabledIDList.Add(item)
            Next
            ' EnableQuestionType skips its work while the status is already Enabled, so the status
            ' has to change after that call, not before.
            If _isEnjoyQuestionTypeSet Then
                EnableQuestionType()
                BaseStatus = Enums.BaseStatus.Enabled
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    'This is used to enable base
    Sub Enable(ByVal portAddress As String)
        ' Enables one base. An ID not in connectedIDList is ignored. The status becomes Enabled
        ' once the enabled count equals the connected count. For example, with two bases
        ' connected, the first call leaves the status unchanged and the second sets Enabled.
        Try
            If Not enabledIDList.Contains(portAddress) And connectedIDList.Contains(portAddress) Then
                enabledIDList.Add(portAddress)
                EnableQuestionType()
            End If
            ' The counts are compared rather than the contents, so a duplicate in either list can
            ' change when Enabled is reached.
            If enabledIDList.Count = connectedIDList.Count AndAlso Not BaseStatus = MelreTor.Enums.BaseStatus.Enabled Then
                BaseStatus = Enums.BaseStatus.Enabled
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    'This is used to diable base
    Sub Disable() Implements IBase.Disable
        ' Clears every enabled base and detaches the key handler, so later presses are not
        ' recorded until the base is enabled again.
        Try
            enabledIDList.Clear()
            DisableQuestionType()
            BaseStatus = Enums.BaseStatus.Disabled
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    'This is used to diable base
    Sub Disable(ByVal portAddress As String)
        ' Removing an ID that is not enabled is a no-op, but the Count check below still runs, so
        ' calling this with no enabled bases still detaches the handler and sets Disabled.
        Try
            If enabledIDList.Contains(portAddress) Then
                enabledIDList.Remove(portAddress)
            End If
            ' The handler stays attached while any base is still enabled, because EnjoyKeyStatus
            ' filters presses per base through enabledIDList.
            If enabledIDList.Count = 0 Then
                DisableQuestionType()
                BaseStatus = Enums.BaseStatus.Disabled
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ' This is used to request the information of devices which are connected to the base.
    Public Sub RequestBaseInformation() Implements IBase.RequestBaseInformation
    End Sub

    ''' <summary>
    ''' Stops the current question, marks polling closed, raises the library's stop flag and clears
    ''' its message buffer. It runs the same way whether or not polling was open.
    ''' </summary>
    Public Sub SendClosePollingMessageToBase() Implements IBase.SendClosePollingMessageToBase
        Try
            StopQuestionType()
            _isPollingOpened = False
            ' The flag is set before the buffer is cleared, so the polling thread sees the stop
            ' first.
            apiBaseConnection.isPollingStopped = True
            apiBaseConnection.ClearMessageBuffer()
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a question for a slide. When maxValidAnswerNumber is not 0, it replaces the limit of
    ''' the current question type first. Polling starts only if the base ends up Enabled and the
    ''' library creates its message buffer.
    ''' </summary>
    Public Sub SendOpenPollingMessageToBase(ByVal maxValidAnswerNumber As Integer, ByVal slideIndex As String) Implements IBase.SendOpenPollingMessageToBase
        Try
            ' Any status other than Disconnected, including Disabled, is first forced to
            ' Connected. That makes EnableQuestionType see "not Enabled" and reattach the key
            ' handler, and then the status becomes Enabled.
            If Not BaseStatus = MelreTor.Enums.BaseStatus.Disconnected Then
                BaseStatus = Enums.BaseStatus.Connected
                EnableQuestionType()
                BaseStatus = Enums.BaseStatus.Enabled
            End If
            ' AndAlso keeps CreateMessageBuffer from running when the base is Disconnected, so no
            ' buffer is made for a base that is not there.
            If BaseStatus = MelreTor.Enums.BaseStatus.Enabled AndAlso apiBaseConnection.CreateMessageBuffer() Then
                Config.SessionID = slideIndex
                ' The session ID is set before the question starts, so every OnKeypadResponse
                ' raised for this question carries the new slide index.
                StartQuestionType(maxValidAnswerNumber)
                _isPollingOpened = True
                ' Cleared before the polling thread starts, so a close that comes first stops it.
                apiBaseConnection.isPollingStopped = False
                ' Each open starts a new background STA thread and keeps only the latest one in
                ' trd; the process does not wait on it at exit because it is a background thread.
                trd = New System.Threading.Thread(AddressOf threadTaskLocal)
                trd.IsBackground = True
                trd.SetApartmentState(Threading.ApartmentState.STA)
                trd.Start()
            End If

        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point of the polling thread started by SendOpenPollingMessageToBase; it only hands
    ''' control to the library's ThreadTask.
    ''' </summary>
    Public Sub threadTaskLocal()
        ' SendOpenPollingMessageToBase clears isPollingStopped before starting this thread, and
        ' SendClosePollingMessageToBase sets it back to True.
        apiBaseConnection.ThreadTask()
    End Sub
    ' This is used to set the base information. I added this part here just because the devices which are not from eInstruments have also similar method. For eInstruments devices, this part is called from the response itself.
    Public Sub SetBaseIdentificationProperties(ByVal baseID As String, ByVal baseAddress As String) Implements IBase.SetBaseIdentificationProperties
    End Sub

    Public Sub SetGroups(ByVal objPollingGroup As PollingGroup) Implements IBase.SetGroups

    End Sub

    ''' <summary>
    ''' Forwards base details to OnBaseProperties, putting a fixed 1 in the argument after BaseID.
    ''' It also passes how many IDs connectedIDList holds at the moment of the call.
    ''' </summary>
    Public Sub SetEnjoyDeviceInfo(ByVal portName As String, ByVal BaseID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)

        ' Because the count is read at raise time, during ConnectAll every event reports the final
        ' connected total rather than a running count.
        RaiseEvent OnBaseProperties(portName, BaseID, 1, HVer, SVer, HSerial, connectedIDList.Count, New PollingGroup())

    End Sub

    'This is used to set the Enjoy base question type to SignIn
    Sub SetQuestionTypeToSignIn(ByVal signINMode As Enums.SignInMode, ByVal startMode As Enums.StartMode)
        ' Like most setters, this one does nothing until a base has connected.
        ' ResetPreviousQuestionType runs first so the old question object is cleared and the key
        ' handler detached before the new object is built.
        Try
            If _baseConnected Then
                ' The if condition is to check the previously set question types, whether the requesting question type is already set to the base or not. If it is already set, do nothing. Otherwise, reset it and assign the requested question type.
                'Setting the sign in properties

                ResetPreviousQuestionType(Enums.QuestionType.SignIn)
                SignIn = New rf21x_api_csharp.SignIn
                SignIn.SignInMode = signINMode
                SignIn.StartMode = startMode
                _isEnjoyQuestionTypeSet = True

            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    'This is used to set Choice type to base
    Public Sub SetQuestionTypeToChoices(ByVal startMode As Enums.StartMode, ByVal lessEnabled As Enums.LessEnabled, ByVal modifyMode As Enums.ModifyMode, ByVal optionMode As Enums.OptionsMode, ByVal secracyMode As Enums.SecrecyMode, ByVal maxOption As Integer, ByVal optionalN As Integer)
        ' Unlike the other setters, this one has no _baseConnected check, so a Choice question can
        ' be set before any base connects. choices.Options starts at maxOption, and
        ' StartQuestionType may replace it with a non-zero maxValidAnswerNumber.
        Try
            ResetPreviousQuestionType(Enums.QuestionType.Choices)
            choices = New rf21x_api_csharp.Choice
            choices.LessEnabled = lessEnabled
            choices.Options = maxOption
            choices.ModifyMode = modifyMode
            choices.OptionMode = optionMode
            choices.OptionalN = optionalN
            choices.StartMode = startMode
            _isEnjoyQuestionTypeSet = True
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    'This is used to set the Enjoy base question type to True_false
    Sub SetQuestionTypeToTrueFalse(ByVal trueFalseMode As Enums.TrueFalseMode, ByVal startMode As Enums.StartMode, ByVal modifyMode As Enums.ModifyMode, ByVal secracyMode As Enums.SecrecyMode)
        ' currentQuestionType is also set here directly, although ResetPreviousQuestionType has
        ' already set it to TrueFalse on every path that does not throw.
        Try
            If _baseConnected Then
                ' The if condition is to check the previously set question types, whether the requesting question type is already set to the base or not. If it is already set, do nothing. Otherwise, reset it and assign the requested question type.
                ResetPreviousQuestionType(Enums.QuestionType.TrueFalse)
                trueFalse = New rf21x_api_csharp.TrueFalse
                trueFalse.TrueFalseMode = trueFalseMode
                trueFalse.ModifyMode = modifyMode
                trueFalse.SecracyMode = secracyMode
                trueFalse.StartMode = startMode
                currentQuestionType = Enums.QuestionType.TrueFalse
                _isEnjoyQuestionTypeSet = True
            End If

        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    'This is used to set grading type to base
    Public Sub SetQuestionTypeToGrade(ByVal startMode As Enums.StartMode, ByVal modifyMode As Enums.ModifyMode, ByVal secracyMode As Enums.SecrecyMode, ByVal numericalGrade As Integer)
        ' NumericalGrade starts as numericalGrade and is replaced at start time when a non-zero
        ' maxValidAnswerNumber is passed, for example 5 set here and 10 passed on open gives 10.
        Try
            If _baseConnected Then
                ResetPreviousQuestionType(Enums.QuestionType.Grade)
                grade = New rf21x_api_csharp.Grade
                grade.NumericalGrade = numericalGrade
                grade.StartMode = startMode
                grade.ModifyMode = modifyMode
                grade.SecracyMode = secracyMode
                _isEnjoyQuestionTypeSet = True
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    'This is used to set sequence type to base
    Public Sub SetQuestionTypeToSequence(ByVal startMode As Enums.StartMode, ByVal lessEnabled As Enums.LessEnabled, ByVal modifyMode As Enums.ModifyMode, ByVal optionMode As Enums.OptionsMode, ByVal secracyMode As Enums.SecrecyMode, ByVal optionalN As Integer, ByVal optionalCount As Integer)
        ' OptionalN is the value StartQuestionType replaces with a non-zero maxValidAnswerNumber;
        ' OptionalCount is kept as given.
        Try
            If _baseConnected Then
                ResetPreviousQuestionType(Enums.QuestionType.Sequence)
                sequence = New rf21x_api_csharp.Sequence
                sequence.ModifyMode = modifyMode
                sequence.OptionalN = optionalN
                sequence.StartMode = startMode
                sequence.OptionsMode = optionMode
                sequence.LessEnabled = lessEnabled
                sequence.SecracyMode = secracyMode
                sequence.OptionalCount = optionalCount
                _isEnjoyQuestionTypeSet = True
            End If

        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    'This is used to set Number to base
    Public Sub SetQuestionTypeToNumber(ByVal numberMode As Enums.NumberMode, ByVal startMode As Enums.StartMode, ByVal modifyMode As Enums.ModifyMode,
                                       ByVal secracyMode As Enums.SecrecyMode, ByVal min As Integer, ByVal max As Integer, ByVal defaultN As Integer)
        ' Max is the limit StartQuestionType may replace; for example, min 1 and max 50 opened
        ' with maxValidAnswerNumber 20 starts with Max 20, while Min and defaultN are left as they
        ' are.
        Try
            If _baseConnected Then
                ResetPreviousQuestionType(Enums.QuestionType.Number)
                number = New rf21x_api_csharp.Number
                number.Min = min
                number.Max = max
                number.NumberMode = numberMode
                number.ModifyMode = modifyMode
                number.SecracyMode = secracyMode
                number.StartMode = startMode
                _isEnjoyQuestionTypeSet = True
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try

    End Sub

    'This is used to set rushAnswer to RF21x_api_csharp.RushAnswer
    Sub SetQuestionTypeToRushAnswer(ByVal startMode As Enums.StartMode)
        ' RushAnswer takes only a start mode, and StartQuestionType ignores maxValidAnswerNumber
        ' for it.
        Try
            If _baseConnected Then
                ResetPreviousQuestionType(Enums.QuestionType.RushAnswer)

                rushAnswer = New rf21x_api_csharp.RushAnswer
                rushAnswer.StartMode = startMode
                _isEnjoyQuestionTypeSet = True
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Only the start mode and the maximum length reach the TextMessage object; the key ID and text
    ''' arguments are not stored by this method.
    ''' </summary>
    Sub SetQuestionTypeToMessage(ByVal startMode As Enums.StartMode, ByVal messageMaxLength As Integer, ByVal messageKeyID As String, ByVal messageTxt As String)
        Try
            If _baseConnected Then
                ResetPreviousQuestionType(Enums.QuestionType.Message)
                message = New rf21x_api_csharp.TextMessage
                message.StartMode = startMode
                message.MsgMaxLength = messageMaxLength
                currentQuestionType = Enums.QuestionType.Message
                _isEnjoyQuestionTypeSet = True
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try

    End Sub

    ' This is used to set the current question type and will reset the previous question type. For each time setting the question type it happened only once. If already question type is 'Choices' then again if we set it does wont unnecessarily reset and set question type. Generally resetting the question type will be stop the current question and reset it, again set it as current. Its not necessary for same choice question.
    Private Sub ResetPreviousQuestionType(ByVal questionType As Enums.QuestionType)
        ' Records a switch of question type. When a type is already set and the new one differs,
        ' the old object is cleared, the key handler is detached, and the old type goes to
        ' previousQuestionType. When the same type is set again, nothing is cleared and the
        ' handler stays attached.
        Try
            If _isEnjoyQuestionTypeSet Then
                ' Because of this check, setting Choices twice in a row reuses the handler
                ' subscription, while Choices then TrueFalse requires Enable or an open to attach
                ' it again.
                If Not currentQuestionType = questionType Then
                    ' Reset the current type, it will be removed in future.
                    Select Case currentQuestionType
                        Case Enums.QuestionType.SignIn
                            SignIn = Nothing
                        Case Enums.QuestionType.Choices
                            choices = Nothing
                        Case Enums.QuestionType.TrueFalse
                            trueFalse = Nothing
                        Case Enums.QuestionType.Sequence
                            sequence = Nothing
                        Case Enums.QuestionType.Number
                            number = Nothing
                        Case Enums.QuestionType.RushAnswer
                            rushAnswer = Nothing
                        Case Enums.QuestionType.Message
                            message = Nothing
                    End Select

                    ' Previously We didn't have to detach/Disable the event on chaging the question type but now it becomes necessary.
                    RemoveHandler apiBaseConnection.EnjoyKeyStatus, AddressOf EnjoyKeyStatus

                    ' Runs after the handler is detached, so the type change is recorded only when
                    ' the detach did not throw.
                    previousQuestionType = currentQuestionType
                    currentQuestionType = questionType
                End If
            Else
                ' Before any type has been set there is no old object or handler to clear, so only
                ' the two type fields are set.
                previousQuestionType = Enums.QuestionType.None
                currentQuestionType = questionType
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the object of the current type and detaches the key handler, but unlike
    ''' ResetPreviousQuestionType it leaves currentQuestionType unchanged. Errors inside the inner
    ''' Try are dropped without logging.
    ''' </summary>
    Private Sub ResetQuestionType()
        Try
            If _isEnjoyQuestionTypeSet Then
                Try
                    Select Case currentQuestionType
                        Case Enums.QuestionType.SignIn
                            SignIn = Nothing
                        Case Enums.QuestionType.Choices
                            choices = Nothing
                        Case Enums.QuestionType.TrueFalse
                            trueFalse = Nothing
                        Case Enums.QuestionType.Sequence
                            sequence = Nothing
                        Case Enums.QuestionType.Number
                            number = Nothing
                        Case Enums.QuestionType.RushAnswer
                            rushAnswer = Nothing
                        Case Enums.QuestionType.Message
                            message = Nothing
                    End Select
                    ' Previously We don't have to detach the event on changin the question type but now it becomes necessary.
                    RemoveHandler apiBaseConnection.EnjoyKeyStatus, AddressOf EnjoyKeyStatus
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches EnjoyKeyStatus only when a question type is set and the base is not already
    ''' Enabled. Removing first means repeated calls still leave exactly one subscription, so each
    ''' key press is recorded once.
    ''' </summary>
    Private Sub EnableQuestionType()
        Try
            ' Callers that want the handler reattached must call this before they set BaseStatus
            ' to Enabled; SendOpenPollingMessageToBase and Enable both follow that order.
            If _isEnjoyQuestionTypeSet AndAlso Not BaseStatus = MelreTor.Enums.BaseStatus.Enabled Then
                RemoveHandler apiBaseConnection.EnjoyKeyStatus, AddressOf EnjoyKeyStatus
                AddHandler apiBaseConnection.EnjoyKeyStatus, AddressOf EnjoyKeyStatus

                handlerAdded = True
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the key handler only when a question type was set; before that no handler was
    ''' attached, so there is nothing to remove.
    ''' </summary>
    Private Sub DisableQuestionType()
        If _isEnjoyQuestionTypeSet Then
            Try
                RemoveHandler apiBaseConnection.EnjoyKeyStatus, AddressOf EnjoyKeyStatus
                handlerAdded = False
            Catch ex As Exception
                Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Starts the question object matching currentQuestionType. A maxValidAnswerNumber of 0 keeps
    ''' the configured limit. For example, Choices set with 4 options and opened with 6 starts with
    ''' 6 and keeps 6 for later opens; opened with 0 it uses whatever Options already holds.
    ''' </summary>
    Private Sub StartQuestionType(ByVal maxValidAnswerNumber As Integer)
        Try
            If _isEnjoyQuestionTypeSet Then
                Select Case currentQuestionType
                    Case Enums.QuestionType.SignIn
                        SignIn.Start()
                    Case Enums.QuestionType.Choices
                        ' Grade, Sequence and Number use the same rule against their own limit
                        ' field; SignIn, TrueFalse, RushAnswer and Message ignore the number.
                        If Not maxValidAnswerNumber = 0 Then
                            choices.Options = maxValidAnswerNumber
                        End If
                        choices.Start()
                    Case Enums.QuestionType.TrueFalse
                        trueFalse.Start()
                    Case Enums.QuestionType.Grade
                        If Not maxValidAnswerNumber = 0 Then
                            grade.NumericalGrade = maxValidAnswerNumber
                        End If
                        grade.Start()
                    Case Enums.QuestionType.Sequence
                        If Not maxValidAnswerNumber = 0 Then
                            sequence.OptionalN = maxValidAnswerNumber
                        End If
                        sequence.Start()
                    Case Enums.QuestionType.Number
                        If Not maxValidAnswerNumber = 0 Then
                            number.Max = maxValidAnswerNumber
                        End If
                        number.Start()
                    Case Enums.QuestionType.RushAnswer
                        rushAnswer.Start()
                    Case Enums.QuestionType.Message
                        message.Start()
                End Select
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the object matching currentQuestionType. Errors from the inner Try, such as Stop on an
    ''' object that ResetQuestionType cleared, are dropped without logging, so closing polling still
    ''' goes on.
    ''' </summary>
    Public Sub StopQuestionType()
        Try
            If _isEnjoyQuestionTypeSet Then
                Try
                    Select Case currentQuestionType
                        Case Enums.QuestionType.SignIn
                            SignIn.Stop()
                        Case Enums.QuestionType.Choices
                            choices.Stop()
                        Case Enums.QuestionType.TrueFalse
                            trueFalse.Stop()
                        Case Enums.QuestionType.Grade
                            grade.Stop()
                        Case Enums.QuestionType.Sequence
                            sequence.Stop()
                        Case Enums.QuestionType.Number
                            number.Stop()
                        Case Enums.QuestionType.RushAnswer
                            rushAnswer.Stop()
                        Case Enums.QuestionType.Message
                            message.Stop()
                    End Select
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ' Displays the response votes from the base into the list for the user to see.
    Private Sub EnjoyKeyStatus(ByVal sender As Object, ByVal e As rf21x_api_csharp.EnjoyMessageEventArgs)
        ' Runs on whatever thread the library raises EnjoyKeyStatus on. A press is stored and
        ' forwarded only when its HIDSN equals one of the device instance IDs in enabledIDList.
        Try
            If enabledIDList.Contains(e.HIDSN) Then

                ' The keypad ID is read as hexadecimal text, so KeypadId "1A" gives keypadSerial
                ' 26 and "10" gives 16; text that is not hexadecimal throws and the press is
                ' dropped at the Catch.
                Dim keypadSerial As Integer = Convert.ToInt32(Convert.ToString(e.KeypadId), 16)

                ' Locking on the list itself guards against presses arriving on more than one
                ' thread; readers of VoteList share this same list.
                SyncLock _voteList
                    _voteList.Add(Utility.CreateVote(e.Data, e.KeypadId, keypadSerial, 0))
                End SyncLock
                ' The vote is stored before the event is raised, so a handler of OnKeypadResponse
                ' already finds it in VoteList.
                RaiseEvent OnKeypadResponse(Config.SessionID, e.HIDSN, 0, 0, e.KeypadId, keypadSerial, e.KeyTime, 0, 0, 0, e.Data)
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a base being plugged in again. It copies the device details, marks the base both
    ''' connected and enabled, loads its keypad range, reopens it on an STA thread, and raises
    ''' OnBaseProperties with its serial. The device type is always set to rf219 here, whatever type
    ''' the base had when it was first connected.
    ''' </summary>
    Private Sub OnEnjoyDevicesConnected(ByVal sender As Object, ByVal e As rf21x_api_csharp.EnjoyEventArgs)
        Try

            ' To add the device to know device list again after un plugging and replag-in back. If the device was unplugged, it will be remove from the list. Adding it again here.
            Dim enjoyDevice As New rf21x_api_csharp.EnjoyEventArgs
            Dim srlNum As String = String.Empty

            enjoyDevice.DevicePID = e.DevicePID
            enjoyDevice.DeviceVID = e.DeviceVID
            enjoyDevice.DeviceInstanceID = e.DeviceInstanceID
            enjoyDevice.DeviceInstancePath = e.DeviceInstancePath

            ' Added without a duplicate check, so a device plugged in several times appears
            ' several times in pubListConnectedEnjoyDevices.
            pubListConnectedEnjoyDevices.Add(enjoyDevice)
            ' The base becomes enabled straight away, but presses reach EnjoyKeyStatus only if the
            ' key handler is already attached from an earlier Enable or open.
            If Not enabledIDList.Contains(e.DeviceInstanceID) Then enabledIDList.Add(e.DeviceInstanceID)
            If Not connectedIDList.Contains(e.DeviceInstanceID) Then connectedIDList.Add(e.DeviceInstanceID)

            ' _port must be set before the thread starts, because ConnectLocal reads _port and
            ' ignores the ID passed to Start below.
            _deviceType = "rf219"
            _port = e.DeviceInstanceID

            ' START - Read from the config file - to set the min-max keypad id range.
            Dim DorravoDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Dorravo"
            Dim rangeFilePath As String = System.IO.Path.Combine(DorravoDir, "EnjoyKeypadIDMinMaxRanges")
            If File.Exists(rangeFilePath) Then
                Using sr As New StreamReader(rangeFilePath)
                    While (Not sr.EndOfStream)
                        Dim str As String = sr.ReadLine()
                        Dim words() As String = str.Split(",")
                        If words(0).Equals("EnjoyBaseHid=" & _port) Then
                            _minID = words(1).Replace("MinID=", "")
                            _maxID = words(2).Replace("MaxID=", "")
                        End If
                    End While
                    sr.Close()
                End Using
            End If
            ' END - Read from the config file - to set the min-max keypad id range.

            ' To set the keypad id for each device
            Dim myThread As New System.Threading.Thread(AddressOf ConnectLocal)
            myThread.IsBackground = True
            myThread.SetApartmentState(System.Threading.ApartmentState.STA)

            ' The instance ID is passed to Start but ConnectLocal does not use its argument; the
            ' join makes the serial read below wait for the reconnect to finish.
            myThread.Start(e.DeviceInstanceID)

            myThread.Join()
            ' The result is not read here, and a later connect must not take it for its own.
            connectLocalReturnVal = False

            ' The serial read uses the same instance ID, so the event reports the serial of the
            ' base that was just plugged in.
            apiBaseConnection.ReadDeviceSerialNumber(e.DeviceInstanceID, srlNum, False)
            SetEnjoyDeviceInfo(e.DeviceInstanceID, 0, 1, 1, 0, srlNum)

        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    <STAThread()>
    Private Sub OnEnjoyDevicesDisconnected(ByVal sender As Object, ByVal e As rf21x_api_csharp.EnjoyEventArgs)
        ' Handles a base being unplugged. It acts only on a device found in
        ' pubListConnectedEnjoyDevices and listed in connectedIDList. The base leaves both ID
        ' lists and the device list, its serial is read, it is force-disconnected on an STA
        ' thread, and then OnBaseDisconnect is raised.
        Try
            ' Find returns the first match by instance ID, or Nothing when this instance never
            ' recorded the device, in which case nothing else happens.
            Dim enjoyDevice = pubListConnectedEnjoyDevices.Find(Function(device) device.DeviceInstanceID = e.DeviceInstanceID)

            If Not enjoyDevice Is Nothing Then
                If enabledIDList.Contains(enjoyDevice.DeviceInstanceID) Then
                    enabledIDList.Remove(enjoyDevice.DeviceInstanceID)
                End If

                If connectedIDList.Contains(enjoyDevice.DeviceInstanceID) Then
                    connectedIDList.Remove(enjoyDevice.DeviceInstanceID)

                    ' The status turns Disconnected only when the last connected base leaves; with
                    ' bases still present it keeps its value, such as Enabled.
                    If connectedIDList.Count = 0 Then
                        _status = Enums.BaseStatus.Disconnected
                    End If

                    pubListConnectedEnjoyDevices.Remove(enjoyDevice)

                    Dim srlNum As String = String.Empty
                    ' The serial is read before the forced disconnect below, and this is the
                    ' serial OnBaseDisconnect reports.
                    apiBaseConnection.ReadDeviceSerialNumber(enjoyDevice.DeviceInstanceID, srlNum, False)

                    Dim myThread As New System.Threading.Thread(AddressOf disconnectLocal)
                    myThread.IsBackground = True
                    myThread.SetApartmentState(System.Threading.ApartmentState.STA)

                    ' The ID is passed as the thread argument, which disconnectLocal converts with
                    ' ToString; the join keeps OnBaseDisconnect from firing before the disconnect
                    ' returns.
                    myThread.Start(enjoyDevice.DeviceInstanceID)

                    myThread.Join()

                    RaiseEvent OnBaseDisconnect(0, srlNum)

                End If
            End If
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name & "." & MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the STA threads that the connect methods and the plug-in handler start. It ignores
    ''' data and connects with the current _deviceType, _port, _minID and _maxID, then reports the
    ''' library's result through connectLocalCompletedDelegate.
    ''' </summary>
    Public Sub ConnectLocal(ByVal data As Object)
        Try
            ' If the library call throws, the delegate never runs and connectLocalReturnVal keeps
            ' its last value, which callers reset to False after each success.
            connectLocalCompletedDelegate.Invoke(apiBaseConnection.connect(_deviceType, _port, _minID, _maxID))
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name & "." & MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Force-disconnects the base whose instance ID is given as the thread argument; a Nothing
    ''' argument throws on ToString and is only logged.
    ''' </summary>
    Public Sub disconnectLocal(ByVal data As Object)
        Try
            apiBaseConnection.DisconnectSingleBaseByForce(data.ToString())
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Function GetConnectedEnjoyBases() As List(Of rf21x_api_csharp.EnjoyEventArgs)
        Dim iCount As Integer = 0
        Dim hidSerialNumber As StringBuilder = New StringBuilder()

        GetConnectedEnjoyBases = New List(Of rf21x_api_csharp.EnjoyEventArgs)
        Dim enjoyObj As rf21x_api_csharp.EnjoyEventArgs = Nothing
        Try

            ' The StringBuilder is filled by the call; the 100 passed with it is handed to the
            ' library unchanged.
            While apiBaseConnection.GetHidSerialNumber(iCount, hidSerialNumber, 100)
                If Not String.IsNullOrWhiteSpace(hidSerialNumber.ToString()) Then
                    enjoyObj = New rf21x_api_csharp.EnjoyEventArgs()
                    ' This prefixed form is the device instance ID used as the key in the ID
                    ' lists, the range file and the key-press filter.
                    enjoyObj.DeviceInstanceID = "hid://" & hidSerialNumber.ToString
                    GetConnectedEnjoyBases.Add(enjoyObj)
                End If
                ' We have to reset bacause Else the first enjoy base serial stays in the stringbuilder and adds to the second enjoy base seial.
                ' So that enjoy base serial number = serial no1 + serial no2
                iCount += 1
                hidSerialNumber = New StringBuilder()
            End While
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Adds the device without a duplicate check and returns True; it returns False only if the add
    ''' throws.
    ''' </summary>
    Public Function AddEnjoyDevice(ByVal obj As rf21x_api_csharp.EnjoyEventArgs) As Boolean
        Try
            pubListConnectedEnjoyDevices.Add(obj)
            AddEnjoyDevice = True
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Passes straight through to the library and returns False when the call throws, after logging
    ''' the exception.
    ''' </summary>
    Public Function WriteDeviceSerialNumber(ByVal port As String, ByRef serialNumber As String) As Boolean
        Try
            WriteDeviceSerialNumber = apiBaseConnection.WriteDeviceSerialNumber(port, serialNumber)
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            WriteDeviceSerialNumber = False
        End Try
    End Function

    ''' <summary>
    ''' Detaches the plug and unplug handlers so library events no longer reach this instance;
    ''' InitializeChildObjects attaches them again.
    ''' </summary>
    Public Sub ReleaseChildObjects()
        If Not apiBaseConnection Is Nothing Then
            RemoveHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            RemoveHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected
        End If
    End Sub

    ''' <summary>
    ''' Reattaches the plug and unplug handlers only if a connection object already exists; it does
    ''' not create one.
    ''' </summary>
    Public Sub InitializeChildObjects()
        If Not apiBaseConnection Is Nothing Then
            ' Detach event in case there are previously attached events
            RemoveHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            RemoveHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected

            ' Attach necessary event
            AddHandler apiBaseConnection.EnjoyConnectedEvent, AddressOf OnEnjoyDevicesConnected
            AddHandler apiBaseConnection.EnjoyDisconnectEvent, AddressOf OnEnjoyDevicesDisconnected
        End If
    End Sub

    ''' <summary>
    ''' Passes straight through to the library and returns False when the call throws.
    ''' </summary>
    Public Function ResetDeviceSerialNumber(ByVal port As String) As Boolean
        Try
            ResetDeviceSerialNumber = apiBaseConnection.ResetDeviceSerialNumber(port)
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            ResetDeviceSerialNumber = False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the write and reset helpers, this has no Try, so a library exception or a missing
    ''' connection object reaches the caller.
    ''' </summary>
    Public Function ReadDeviceSerialNumber(ByVal port As String, ByRef serialNumber As String, ByVal isDefault As Boolean) As Boolean
        ReadDeviceSerialNumber = apiBaseConnection.ReadDeviceSerialNumber(port, serialNumber, isDefault)
    End Function

    ''' <summary>
    ''' Creates the connection object when needed but attaches no plug or unplug handlers, and
    ''' returns the library's result unchanged.
    ''' </summary>
    Public Function SetKeypadID(ByVal portAddress As String, ByVal keypadID As Integer) As Integer
        If apiBaseConnection Is Nothing Then
            apiBaseConnection = New rf21x_api_csharp.rf21x_api_Base
        End If
        Return apiBaseConnection.SetKeypadId(portAddress, keypadID)
    End Function

    ''' <summary>
    ''' Creates the shared portList on first use and adds this instance without checking whether it
    ''' is already there.
    ''' </summary>
    Private Sub AddToList()
        Try
            ' check if it needs to create a new object of the list
            If IsNothing(portList) Then portList = New List(Of Enjoy)
            ' Repeated adds of one instance do not change IsVoteReceived, which only needs any
            ' entry with votes.
            portList.Add(Me)
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as any instance in portList has at least one vote. If portList is still
    ''' Nothing, the loop throws, the exception is logged, and the result is False.
    ''' </summary>
    Private Shared Function IsVoteReceived() As Boolean
        Try
            ' VoteList is read here without taking the lock that EnjoyKeyStatus uses.
            For Each port As Enjoy In portList
                If port.VoteList.Count > 0 Then
                    Return True
                End If
            Next
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs on the connect thread; the value is read only after the starting thread's Join returns.
    ''' </summary>
    Private Sub ConnectLocalCompletedCallback(ByVal connectCallStatus As Boolean)
        Try
            connectLocalReturnVal = connectCallStatus
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try

    End Sub

    ''' <summary>
    ''' Returns its argument unchanged; setKeypadIDCompletedDelegate refers to it through the
    ''' ConnectLocalCompleted type, which drops the return value.
    ''' </summary>
    Private Function SetKeypadIDCompletedCallback(ByVal setKeypadIDStatus As Boolean) As Boolean
        Try
            SetKeypadIDCompletedCallback = setKeypadIDStatus
        Catch ex As Exception
            Logging.Log(MethodBase.GetCurrentMethod().DeclaringType.Name + "." + MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try

    End Function

    ''' <summary>
    ''' ConnectLocalCompleted is the signature ConnectLocal calls with the library's Boolean connect
    ''' result.
    ''' </summary>
    Private Delegate Sub ConnectLocalCompleted(ByVal connectCallStatus As Boolean)
    Private Delegate Function SetKeypadIDCompleted(ByVal setKeypadIDStatus As Boolean) As Boolean

End Class
