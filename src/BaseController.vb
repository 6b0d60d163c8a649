' Coordinates serial-port, Ethernet, MyVote and Enjoy bases behind one dictionary keyed by port
' address or, for the two shared objects, by a fixed key. ConnectAllBases resets counters and
' starts a timeout thread; each base report passes through Port_OnBaseProperties, which checks the
' licence, records the base in _baseList, enables or disables it and counts it toward the
' HardwareInitializationComplete event. Keypad votes go into one growing _responseList, and polls
' are index ranges into it: opening records a start index, closing stores an offset-and-count
' Marker under the poll ID, and read and XML methods slice by those markers. SetAppID must run
' before bases report.
Imports rf21x_api_csharp
Imports System.IO.Ports
Imports System.Management
Imports System.IO

''' <summary>
''' Every instance keeps its own dictionaries, lists and counters; only the three Shared fields
''' below are common to all instances, and the serial probe in ConnectAllProVoteBases writes two of
''' them.
''' </summary>
Public Class BaseController
    'This Thread really serves as a timeout object.  We sleep this thread for the timeOut duration.  
    'If we are still connected Base initialized we fire OnBaseInitializationComplete event then abort this thread.
    'If For some reason this thread is allowed to timeout it simply exists quietly.  We shouldn't run into that issue, but it has potential.
    Private hardwareInitializationThread As System.Threading.Thread

    'Constants for Base Keys used in our base dictionary.
    Private Const MYVOTE_KEY As String = "MyVoteKey"
    ''' <summary>
    ''' Serial and Ethernet bases get one dictionary entry per port, while all MyVote bases share
    ''' the single object stored under MYVOTE_KEY and all Enjoy bases the one under ENJOY_KEY;
    ''' per-base calls for those two families look up the shared object and pass the base ID or port
    ''' to it.
    ''' </summary>
    Private Const ENJOY_KEY As String = "EnjoyKey"

    'Constant to represent how long we wait before assuming the Base initializtion is complete.
    Private Const _hardwareInitializationTimeOut As Integer = 15000

    'Base Objects
    Private myVoteBaseObj As MyVote
    ''' <summary>
    ''' Created on first use by InstantiateMyVoteObject and InstantiateEnjoyObject and never set
    ''' back to Nothing here, so a later reconnect reuses the same object even after its dictionary
    ''' entry was removed; some public members, such as the match mode, keypad and device serial
    ''' methods, reach these fields directly instead of going through the dictionary.
    ''' </summary>
    Private enjoyBaseObj As Enjoy

    'Licensing Object
    Private licensingObj As Licensing

    'This dictionary object will hold our Base Polling Groups.
    Private pollingGroupsDictionaryObject As New Dictionary(Of String, PollingGroup)

    'This dictionary will store a one to one relationship from the string Base Key, to the Base/Port object.
    ' the string Base Key will serves as the momonic name for the Base.
    ' With our SerialPort object the dictionary key will be a com port number:  Example "Com1".
    ' With our Ethernet Port object the dictionary key will be an IP address whos value highest bit ranges from 0 - 255.
    Private _baseDictionary As New Dictionary(Of String, IBase)

    'A list of Bases and Serial Numbers that are loaded when Application ID is setup.
    Private _baseList As New List(Of Base)

    'Count the number of Bases identified.  
    'Once this counter matches the number of bases connected raise our OnInitialezationComplete Event.
    Private _myVoteBaseCounter As Integer = 0
    ''' <summary>
    ''' The serial counter rises with each serial-base report while initialization is pending and is
    ''' compared with _proVoteBaseConnected, which ConnectAllBases sets to the number of serial
    ''' ports on the machine rather than the number of bases that answered.
    ''' </summary>
    Private _proVoteBaseCounter As Integer = 0
    Private _proVoteBaseConnected As Integer = 0
    ''' <summary>
    ''' The Enjoy counter rises with each Enjoy report while initialization is pending and falls
    ''' with each licensed Enjoy disconnect; _enjoyVoteBaseConnected is the PollingMode value of the
    ''' latest Enjoy report. ConnectAllBases reads the counter to decide whether to fall back to
    ''' MyVote bases.
    ''' </summary>
    Private _enjoyVoteBaseCounter As Integer = 0
    Private _enjoyVoteBaseConnected As Integer = 0

    'We use these flags to decide if the base initialization is complete and can fire the HardwareInitializationComplete event.
    Private _myVoteInitializationComplete As Boolean = False
    ''' <summary>
    ''' Each family flag is set when that family's report count matches its expected count, or by
    ''' the timeout thread; HardwareInitializationCompleteCheckSub raises its event only when all
    ''' three are True.
    ''' </summary>
    Private _proVoteInitializationComplete As Boolean = False
    Private _enjoyVoteInitializationComplete As Boolean = False
    ''' <summary>
    ''' True only from ConnectAllBases until the completion event is raised; while it is False,
    ''' Port_OnBaseProperties does no counting and neither the check nor the timeout thread raises
    ''' anything.
    ''' </summary>
    Private _raiseHardwareInitializationComplete As Boolean = False

    'This list stores all the response received from various Bases / Ports.  
    'It is filled by calling Port_OnKeypadResponse within this class.  
    Private _responseList As New List(Of Response)
    ''' <summary>
    ''' Start index into _responseList for GetResponsesAfterMarker and WriteXMLAfterMarker; it moves
    ''' only through SetResponseMarker, GetResponses with SetMarker True, or ClearAllResponses.
    ''' </summary>
    Private _responseListMarker As Integer = 0

    'This dictionary maps poll id to one or more marker(s)
    'as for one polling session there could be multiple modifications.
    'For expediency these marker(s) refer directly to the location in the _responseList variable.
    Private _pollDictionary As New Dictionary(Of String, List(Of Marker))
    ''' <summary>
    ''' ID of the poll most recently opened while at least one base was stored; the GetResponses
    ''' overloads without an ID read it.
    ''' </summary>
    Private _currentPollID As String = String.Empty
    ''' <summary>
    ''' Count of _responseList when that poll opened, so responses from this index on belong to it
    ''' until ClosePolling turns the range into a Marker.
    ''' </summary>
    Private _currentPollMarker As Integer = 0
    ''' <summary>
    ''' Set by SendOpenPollingMessageToAllBases and cleared by ClosePolling, ConnectAllBases and
    ''' DisconnectAllBases; CheckPollingOpen and CanWriteXML test it.
    ''' </summary>
    Private _isPollingOpened As Boolean = False

    'Holds the last response marker index
    Private _lastResponseMarkerIndex As Integer = 0
    'Holds the last response index
    Private _lastResponseIndex As Integer = 0

    'QuestionType's dictionary of this class against pollID
    Private _pollQuestionDictionary As New Dictionary(Of String, QuestionTypes.Question)

    'Handle to SerialPortTx Objetc for ProVotePort base
    Dim objPortManager As SerialPortManager
    Dim objSerialPortComm As SerialPortComm
    Dim objSerialPort As New SerialPort()
    Private objdto As New DTOSerialBaseProperties

    ''' <summary>
    ''' Set True by SendMessage after each probe write; this class never sets it back to False.
    ''' </summary>
    Public Shared isPVCConnectCalled As Boolean = False 'Added for filtering the PVC connect calls from Enjoy side.
    ''' <summary>
    ''' Holds the port currently being probed by ConnectAllProVoteBases; being Shared, every
    ''' instance sees the last port probed by any instance.
    ''' </summary>
    Public Shared portName As String = String.Empty 'Added for holding the port name, on which PVC base is connected
    ''' <summary>
    ''' Reset to True after each probed port; a port is passed to ConnectSerialBase only if this
    ''' still converts to True after the probe's one-second wait, so anything that clears it in that
    ''' window keeps the port from being connected.
    ''' </summary>
    Public Shared isDetectedBasePVC As Object = True 'Added for processing the base info request

    Private _IsAccessible As Boolean = True
    Public ReadOnly Property IsAccessible As Boolean
        Get
            Return _IsAccessible
        End Get
    End Property

#Region "Events"
    ''' <summary>
    ''' Raised only for licensed bases; MyVote and Enjoy reports arrive with PollingMode replaced by
    ''' 0, because for them that parameter carries a base count.
    ''' </summary>
    Public Event OnBaseProperties(ByVal portName As String, ByVal baseID As Long, ByVal baseAddress As Long, ByVal baseFirmwareMajor As Long, ByVal baseFirmwareMinor As Long, ByVal baseSerialNumber As String, ByVal pollingMode As Long, ByRef pollingGroups As PollingGroup)
    ''' <summary>
    ''' Raised after the vote has already been appended to _responseList, so a handler that reads
    ''' responses sees it.
    ''' </summary>
    Public Event OnKeypadResponse(ByVal sessionID As String, ByVal portAddress As String, ByVal baseID As Long, ByVal baseAddress As Long, ByVal keypadAddress As Long, ByVal keypadSerialNumber As Long, ByVal timeStamp As Long, ByVal batteryLevel As Long, ByVal firmwareVersionMajor As Long, ByVal firmwareVersionMinor As Long, ByVal selectedOption As String)
    ''' <summary>
    ''' For MyVote bases the serial is empty unless a licensed list entry matched the base ID.
    ''' </summary>
    Public Event OnBaseDisconnect(ByVal baseID As Long, ByVal baseSerial As String)
    ''' <summary>
    ''' The first argument counts licensed bases in _baseList, the second counts every entry,
    ''' licensed or not.
    ''' </summary>
    Public Event HardwareInitializationComplete(ByVal numberOfEnabledBases As Integer, ByVal numberOfDetectedBases As Integer)
    ''' <summary>
    ''' BaseConfig through BaseAddConfig are relayed only from the MyVote object; the Enjoy object's
    ''' handlers are never wired to them.
    ''' </summary>
    Public Event BaseConfig(ByVal BaseID As Long, ByVal BaseChannel As Long, ByVal KeyIDMin As Long, ByVal KeyIDMax As Long, ByVal RFPower As Long)
    Public Event BasicFeature(ByVal baseID As Long, ByVal keyReportMode As Long, ByVal keyOffTime As Long, _
                               ByVal backLightMode As Long, ByVal buzzerMode As Long, ByVal commitMode As Long)
    Public Event MatchStatus(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
    Public Event KeyConfig(ByVal KeyID As Long, ByVal OffTime As Long)
    Public Event KeyModelInfo(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
    Public Event BaseAddConfig(ByVal baseID As Long, ByVal matchMode As Enums.BaseMatchMode, ByVal baseName As String)
#End Region

#Region "Properties"
    ''' <summary>
    ''' True by default, so base reports are checked against the loaded licence serials unless a
    ''' caller turns this off before bases report.
    ''' </summary>
    Private _enforceLicensing As Boolean = True

    ''' <summary>
    ''' Returns the live list rather than a copy, so entries appear in it as keypads answer, and the
    ''' markers held by this class index into it.
    ''' </summary>
    Public ReadOnly Property ResponseList() As List(Of Response)
        Get
            Return _responseList
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes straight through to the Licensing object, so it needs an instance built
    ''' with the parameterless constructor.
    ''' </summary>
    Public Property LicenseFolderPath() As String
        Get
            Return licensingObj.FolderPath
        End Get
        Set(ByVal value As String)
            licensingObj.FolderPath = value
        End Set
    End Property

    Public Property EnforceLicensing() As Boolean
        Get
            Return _enforceLicensing
        End Get
        Set(ByVal value As Boolean)
            _enforceLicensing = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 when no licensed serials have been loaded, whatever higherAppID holds.
    ''' </summary>
    Public ReadOnly Property HigherAppID() As Integer
        Get
            If licensingObj.BaseSerialList.Count > 0 Then
                Return licensingObj.higherAppID
            Else
                Return 0
            End If
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Only this constructor creates the Licensing object that SetAppID, the licence properties and
    ''' the licence check in Port_OnBaseProperties use.
    ''' </summary>
    Public Sub New()
        'Create an instance of the licensing object.
        licensingObj = New Licensing

    End Sub
    ''' <summary>
    ''' Leaves licensingObj as Nothing, so the licensing members and licence checks need an instance
    ''' made with the parameterless constructor instead.
    ''' </summary>
    Public Sub New(ByVal strvartocallonenjoydisconnect As String)
    End Sub

    ''' <summary>
    ''' Connects to Base over serial port, adds to list of connected devices, and enables it if they aren't licensed.
    ''' This function excepts portName as com1 etc.
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Private Function ConnectSerialBase(ByVal portAddress As String, Optional ByVal attemptConnect As Boolean = True) As Boolean
        ' For a new port the object is created and its property and acknowledge handlers attached;
        ' with attemptConnect True it is stored and enabled only if Connect succeeds, otherwise
        ' False is returned and the object is not kept. With attemptConnect False it is stored
        ' unconnected and unenabled, and the function reaches its end without a Return, giving
        ' False.
        Try
            'lock the port dictionary so other objects do not try to remove or add to the hash table.
            If Not _baseDictionary.ContainsKey(portAddress) Then

                Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Serial Base: " & portAddress & " - Connecting ", String.Empty, Enums.LogType.Information)

                ' Property and acknowledge handlers are attached before Connect so a report raised
                ' while connecting already reaches Port_OnBaseProperties; the keypad handler is
                ' attached later, by EnableProVoteBase.
                Dim NewBase As New DorravoSerialPort(portAddress)

                'Add on Base Property Event
                AddHandler NewBase.OnBaseProperties, AddressOf Port_OnBaseProperties

                'Add on Base Acknowledge 
                AddHandler NewBase.OnBaseAcknowledge, AddressOf Port_OnBaseAcknowledge

                If attemptConnect Then
                    'Atempt a single call to connect.
                    If NewBase.Connect Then

                        SyncLock _baseDictionary
                            _baseDictionary.Add(portAddress, NewBase)
                        End SyncLock
                        ' EnableProVoteBase looks the port up in the dictionary, so the Add above
                        ' has to come first; its result is not checked.
                        EnableProVoteBase(portAddress)
                        Return True
                    Else
                        'the base is not connected
                        Return False

                    End If
                Else
                    SyncLock _baseDictionary
                        _baseDictionary.Add(portAddress, NewBase)
                    End SyncLock

                    Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Serial Port: " & portAddress & " - Connected ", String.Empty, Enums.LogType.Information)
                End If
            Else
                'This path will only be used for hot plug and play, so go ahead and call the RequestBaseInformation method.
                RequestBaseInformation(portAddress)
                ' Returns True on this path without any new connection; the reply to the request
                ' arrives later through the base's property event.
                Return True
            End If

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Return False
        End Try
    End Function

    Private Sub InstantiateMyVoteObject()
        Try

            'We need to make sure that we do not add duplicate event handlers which is what would happen if we just added them again.
            'That is the reason for this initial removal call.
            RemoveMyVoteObjectEventHandlers()

            ' Created only once, for the USB type and the ID range "1-8", the same range
            ' ConnectAllMyVoteBases passes to ConnectAll; later calls reuse the existing object
            ' and only refresh its handlers.
            If myVoteBaseObj Is Nothing Then
                myVoteBaseObj = New MyVote(Enums.MyVoteBaseType.USB, "1-8")
            End If

            'Add Event Handlers to dll for MyVote Base.
            AddHandler myVoteBaseObj.OnBaseProperties, AddressOf Port_OnBaseProperties
            AddHandler myVoteBaseObj.OnBaseDisconnect, AddressOf Port_OnBaseDisconnectMyVote
            AddHandler myVoteBaseObj.OnKeypadResponse, AddressOf Port_OnKeypadResponse
            AddHandler myVoteBaseObj.BaseConfig, AddressOf BaseManage_BaseConfig
            AddHandler myVoteBaseObj.BasicFeature, AddressOf BasicFeatureHandler
            AddHandler myVoteBaseObj.MatchStatus, AddressOf BaseManage_MatchStatus
            AddHandler myVoteBaseObj.KeyConfig, AddressOf KeypadManage_KeyConfig
            AddHandler myVoteBaseObj.KeyModelInfo, AddressOf KeyManage_KeyModelInfo
            AddHandler myVoteBaseObj.BaseAddConfig, AddressOf BaseManage_MatchMode
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub InstantiateEnjoyObject()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - start", String.Empty, Enums.LogType.Information)

            'We need to make sure that we do not add duplicate event handlers which is what would happen if we just added them again.
            'That is the reason for this initial removal call.
            RemoveEnjoyObjectEventHandlers()

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - after remove", String.Empty, Enums.LogType.Information)

            If enjoyBaseObj Is Nothing Then
                ' Created once with the HID base type and the rf219 device type; only three
                ' handlers are wired, so the configuration events of this class never come from
                ' Enjoy bases.
                enjoyBaseObj = New Enjoy(Enums.EnjoyBaseType.HID, Enums.EnjoyDeviceType.rf219)
            End If

            'Add Event Handlers to dll for Enjoy Base.
            AddHandler enjoyBaseObj.OnBaseProperties, AddressOf Port_OnBaseProperties
            AddHandler enjoyBaseObj.OnBaseDisconnect, AddressOf Port_OnBaseDisconnectEnjoy
            AddHandler enjoyBaseObj.OnKeypadResponse, AddressOf Port_OnKeypadResponse

            'Initialize the child objects 
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Initialization Of Child Object", String.Empty, Enums.LogType.Information)

            ' RemoveEnjoyObjectEventHandlers, run at the top of this method, has already called
            ' ReleaseChildObjects when the object existed, so every call releases and then
            ' initializes the child objects afresh.
            enjoyBaseObj.InitializeChildObjects()
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        Finally
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - end", String.Empty, Enums.LogType.Information)

        End Try
    End Sub

    Private Sub RemoveMyVoteObjectEventHandlers()
        Try

            ' With no object yet there is nothing to detach, so this can be called before the
            ' first InstantiateMyVoteObject.
            If Not myVoteBaseObj Is Nothing Then

                'Remove Event Handlers to dll for MyVote Base.
                RemoveHandler myVoteBaseObj.OnBaseProperties, AddressOf Port_OnBaseProperties
                RemoveHandler myVoteBaseObj.OnBaseDisconnect, AddressOf Port_OnBaseDisconnectMyVote
                RemoveHandler myVoteBaseObj.OnKeypadResponse, AddressOf Port_OnKeypadResponse
                RemoveHandler myVoteBaseObj.BaseConfig, AddressOf BaseManage_BaseConfig
                RemoveHandler myVoteBaseObj.BasicFeature, AddressOf BasicFeatureHandler
                RemoveHandler myVoteBaseObj.MatchStatus, AddressOf BaseManage_MatchStatus
                RemoveHandler myVoteBaseObj.KeyConfig, AddressOf KeypadManage_KeyConfig
                RemoveHandler myVoteBaseObj.KeyModelInfo, AddressOf KeyManage_KeyModelInfo
                RemoveHandler myVoteBaseObj.BaseAddConfig, AddressOf BaseManage_MatchMode
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub RemoveEnjoyObjectEventHandlers()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - start", String.Empty, Enums.LogType.Information)

            ' Besides detaching handlers this releases the Enjoy child objects, which are only
            ' restored by a later InstantiateEnjoyObject, as the timeout thread does when no
            ' MyVote base reported.
            If Not enjoyBaseObj Is Nothing Then

                'Remove Event Handlers to dll for Enjoy Base.
                RemoveHandler enjoyBaseObj.OnBaseProperties, AddressOf Port_OnBaseProperties
                RemoveHandler enjoyBaseObj.OnBaseDisconnect, AddressOf Port_OnBaseDisconnectEnjoy
                RemoveHandler enjoyBaseObj.OnKeypadResponse, AddressOf Port_OnKeypadResponse

                'Release the child object
                enjoyBaseObj.ReleaseChildObjects()
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        Finally
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - end", String.Empty, Enums.LogType.Information)

        End Try
    End Sub

    ''' <summary>
    ''' Connects to the MyVote Base and adds them to the Base hash table if New; if not simply send RequestBaseInformation
    ''' </summary>
    ''' <param name="baseID"></param>
    Private Function ConnectMyVote(ByVal baseID As String) As Boolean
        ' The MyVote entry is created once and every base ID is then handed to the shared object's
        ' Connect; its result is not read, so True means only that no exception was thrown.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - MyVote BaseID: " & baseID & " - Connecting ", String.Empty, Enums.LogType.Information)

            'We need to make sure that we do not add duplicate event handlers which is what would happen if we just added them again.
            'That is the reason for this initial removal call.
            InstantiateMyVoteObject()

            If Not _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                SyncLock _baseDictionary
                    _baseDictionary.Add(MYVOTE_KEY, myVoteBaseObj)
                End SyncLock

            End If

            Dim ibaseObject As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
            ibaseObject.Connect(baseID)

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - MyVote BaseID: " & baseID & " - Connected ", String.Empty, Enums.LogType.Information)
            Return True
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connects to the Enjoy Base and adds them to the Base hash table if New; if not simply send RequestBaseInformation
    ''' </summary>
    ''' <param name="portAddress">not the Base id   baseID(The Enjoy USB serial number in hex format) </param>
    Private Function ConnectEnjoy(ByVal portAddress As String) As Boolean

        Dim bRtn As Boolean = False

        ' Unlike ConnectMyVote, the result of the shared object's Connect is returned, so False
        ' means the Enjoy object reported a failed connection or an exception was logged.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - start Connecting Enjoy portAddress: " & portAddress & " - ", String.Empty, Enums.LogType.Information)

            'We need to make sure that we do not add duplicate event handlers which is what would happen if we just added them again.
            'That is the reason for this initial removal call.
            InstantiateEnjoyObject()

            If Not _baseDictionary.ContainsKey(ENJOY_KEY) Then
                SyncLock _baseDictionary
                    _baseDictionary.Add(ENJOY_KEY, enjoyBaseObj)
                End SyncLock
            End If

            Dim ibaseObject As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
            bRtn = ibaseObject.Connect(portAddress)

            If bRtn Then
                Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Connected Enjoy Base portAddress: " & portAddress & " -  ", String.Empty, Enums.LogType.Information)
            Else
                Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Failed to Connect Enjoy Base portAddress: " & portAddress & " -  ", String.Empty, Enums.LogType.Information)
            End If

            Return bRtn
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connects to Base over ethernet port, adds to list of connected devices, and enables it.
    ''' This function excepts portName as an IP Address
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ConnectEthernetPort(ByVal IPAddress As String, Optional ByVal attemptConnect As Boolean = True) As Boolean
        ' Same flow as ConnectSerialBase but for an IP address: the Ethernet object is created,
        ' stored and enabled on a successful Connect, stored without connecting when
        ' attemptConnect is False, and only asked for base information when the address is already
        ' a key.
        Try
            'lock the port dictionary so other objects do not try to remove or add to the hash table.
            If Not _baseDictionary.ContainsKey(IPAddress) Then

                Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Ethernet Base: " & IPAddress & " - Connecting ", String.Empty, Enums.LogType.Information)

                Dim newBase As New DorravoEthernetPort(IPAddress)

                'Add on Base Property Event
                AddHandler newBase.OnBaseProperties, AddressOf Port_OnBaseProperties
                AddHandler newBase.OnBaseAcknowledge, AddressOf Port_OnBaseAcknowledge

                If attemptConnect Then

                    If newBase.Connect Then

                        SyncLock _baseDictionary
                            _baseDictionary.Add(IPAddress, newBase)
                        End SyncLock
                        EnableEthernetBase(IPAddress)
                        Return True
                    Else
                        Return False
                    End If
                Else
                    SyncLock _baseDictionary
                        _baseDictionary.Add(IPAddress, newBase)
                    End SyncLock

                    Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Ethernet IP: " & IPAddress & " - Connected ", String.Empty, Enums.LogType.Information)
                End If
            Else
                'This path will only be used for hot plug and play, so go ahead and call the RequestBaseInformation method.
                RequestBaseInformation(IPAddress)
                Return True
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disconnects all SerialBases on a given portName
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Public Sub DisconnectProVoteBase(ByVal portAddress As String)
        ' Order matters: handlers are detached before Disable and DisConnect so no late report or
        ' vote from this port reaches this class, and the dictionary entry goes last; _baseList is
        ' not touched here.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnect All SerialBases All ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(portAddress) Then
                    Dim vpBase As IBase = _baseDictionary.Item(portAddress)
                    ' Only DorravoSerialPort entries are acted on, so any key may be passed;
                    ' DisconnectAllProVoteBases relies on this when it passes every key.
                    If TypeOf (vpBase) Is DorravoSerialPort Then
                        Dim vBase As DorravoSerialPort = CType(vpBase, DorravoSerialPort)

                        'Remove Event Handlers for the serial Base.
                        RemoveHandler vBase.OnBaseProperties, AddressOf Port_OnBaseProperties
                        RemoveHandler vBase.OnKeypadResponse, AddressOf Port_OnKeypadResponse

                        'Disable the Base.  Causes a port shutdown.
                        vBase.Disable()

                        'Close connection to the base but does not stop port.
                        vBase.DisConnect()

                        SyncLock _baseDictionary
                            _baseDictionary.Remove(portAddress)
                        End SyncLock
                    End If
                End If
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)

        End Try
    End Sub

    ''' <summary>
    ''' Disconnects a specific MyVote Base
    ''' </summary>
    ''' <param name="portAddress">This MyVote baseID                       </param>
    ''' <remarks></remarks>
    Private Sub DisconnectMyVoteBase(ByVal portAddress As String)
        ' Only the given base ID is disabled and disconnected; the MYVOTE_KEY entry stays because
        ' the shared object also serves the other MyVote bases, and _baseList is updated by
        ' DisconnectBase, which calls this.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " -  Disconnecting ", String.Empty, Enums.LogType.Information)

            ' The ID must classify as MyVote, meaning it contains neither "com" nor "hid" and is
            ' not a four-part dotted number; otherwise nothing is sent.
            Dim baseType As Enums.BaseType = GetBaseType(portAddress)
            If baseType = Enums.BaseType.MyVote Then
                If _baseDictionary.Count > 0 Then
                    If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                        Dim ibaseObject As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                        'Disable the Base.  Causes a port shutdown.
                        ibaseObject.Disable(portAddress)
                        'Close connection to the base but does not stop port.
                        ibaseObject.DisConnect(portAddress)
                    End If
                End If
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Disconnected ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects a specific Enjoy Base
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Private Sub DisconnectEnjoy(ByVal portAddress As String)
        ' Mirrors DisconnectMyVoteBase for the shared Enjoy object: the port must contain "hid"
        ' for anything to be sent, and the ENJOY_KEY entry is kept.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " -  Disconnecting ", String.Empty, Enums.LogType.Information)

            Dim baseType As Enums.BaseType = GetBaseType(portAddress)
            If baseType = Enums.BaseType.Enjoy Then
                If _baseDictionary.Count > 0 Then
                    If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                        Dim ibaseObject As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                        'Disable the Base.  Causes a port shutdown.
                        ibaseObject.Disable(portAddress)
                        'Close connection to the base but does not stop port.
                        ibaseObject.DisConnect(portAddress)
                    End If
                End If
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Disconnected ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects all EtherBases on a given portName
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Private Sub DisconnectEthernetBase(ByVal portAddress As String)
        ' Same order as DisconnectProVoteBase, applied only when the entry is an Ethernet port
        ' object, so passing a serial port or a shared key does nothing.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnect All SerialBases All ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(portAddress) Then
                    Dim vpBase As IBase = _baseDictionary.Item(portAddress)
                    If TypeOf (vpBase) Is DorravoEthernetPort Then
                        Dim vBase As DorravoEthernetPort = CType(vpBase, DorravoEthernetPort)

                        'Remove Event Handlers for the Ethernet Base.
                        RemoveHandler vBase.OnBaseProperties, AddressOf Port_OnBaseProperties
                        RemoveHandler vBase.OnKeypadResponse, AddressOf Port_OnKeypadResponse

                        'Disable the Base.  Causes a port shutdown.
                        vBase.Disable()

                        'Close connection to the base but does not stop port.
                        vBase.DisConnect()

                        SyncLock _baseDictionary
                            _baseDictionary.Remove(portAddress)
                        End SyncLock
                    End If
                End If
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the connection status to false which removes it from the connected base list
    ''' </summary>
    ''' <param name="portAddress"></param>
    Private Sub DisconnectBaseInList(ByVal portAddress As String)
        ' Matching ignores case, so "COM3" marks an entry stored as "com3"; every matching entry
        ' is updated and stays in the list with IsConnected False.
        For Each Base As Base In _baseList
            If portAddress.ToLower = Base.BaseID.ToLower Then
                Base.IsConnected = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the connected status of all Bases of a given type to false which removes them from the connected base list in this.getBases
    ''' </summary>
    ''' <param name="baseType"></param>
    Private Sub DisconnectAllBaseInList(ByVal baseType As Enums.BaseType)
        ' Each stored BaseID is classified again by GetBaseType, so a family is found by the shape
        ' of its IDs, not by which object reported it.
        For Each newBase As Base In _baseList
            If Me.GetBaseType(newBase.BaseID) = baseType Then
                newBase.IsConnected = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Enables a ProVoteBase to poll, and starts the connection if necessary
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EnableProVoteBase(ByVal portAddress As String) As Boolean
        ' A port found as Disconnected gets one reconnect attempt, and False is returned if that
        ' fails, if the key is unknown or if the entry isn't a serial port object; an exception is
        ' logged and, with no Return in the Catch, the result is False.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Enabling Serial Base: " & portAddress, String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(portAddress) Then
                    Dim vpBase As IBase = _baseDictionary.Item(portAddress)
                    If TypeOf (vpBase) Is DorravoSerialPort Then
                        Dim vBase As DorravoSerialPort = CType(_baseDictionary.Item(portAddress), DorravoSerialPort)
                        If (vBase.BaseStatus = Enums.BaseStatus.Disconnected) Then
                            If vBase.Connect = False Then
                                Return False
                            End If
                        End If
                        'Enable the Base
                        RemoveHandler vBase.OnKeypadResponse, AddressOf Me.Port_OnKeypadResponse
                        AddHandler vBase.OnKeypadResponse, AddressOf Me.Port_OnKeypadResponse
                        vBase.Enable()

                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Disables a Base from being polled.
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Private Sub DisableProVoteBase(ByVal portAddress As String)
        ' Detaching the keypad handler stops this port's votes from reaching _responseList; the
        ' connection and dictionary entry stay, so EnableProVoteBase can reattach without
        ' reconnecting.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Disabling Serial Base: " & portAddress, String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(portAddress) Then
                    Dim vpBase As IBase = _baseDictionary.Item(portAddress)
                    If TypeOf (vpBase) Is DorravoSerialPort Then
                        Dim newBase As DorravoSerialPort = CType(_baseDictionary.Item(portAddress), DorravoSerialPort)
                        RemoveHandler newBase.OnKeypadResponse, AddressOf Me.Port_OnKeypadResponse
                        newBase.Disable()
                    End If
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Enables a MyVote Base to poll
    ''' </summary>
    ''' <param name="baseID">This is the specific baseID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EnableMyVoteBase(ByVal baseID As String) As Boolean
        ' True only says the shared MyVote object exists and Enable was called; it doesn't confirm
        ' that the base ID is known to that object.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Enabling SunVote Base: " & baseID, String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(MYVOTE_KEY) Then

                    Dim ibaseObject As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                    ibaseObject.Enable(baseID)
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Disables one MyVote base through the shared object and leaves its connection and its
    ''' _baseList entry alone.
    ''' </summary>
    Private Sub DisableMyVoteBase(ByVal baseID As String)
        Try
            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                    Dim ibaseObject As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                    ibaseObject.Disable(baseID)
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try

    End Sub

    ''' <summary>
    ''' Enables a Base to poll
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EnableEnjoyBase(ByVal portAddress As String) As Boolean
        ' Like EnableMyVoteBase, True only means the shared Enjoy object exists and Enable was
        ' called with the port.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Enabling Enjoy Base: " & portAddress, String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(ENJOY_KEY) Then

                    Dim ibaseObject As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                    ibaseObject.Enable(portAddress)
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Disables a Base from polling
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Private Sub DisableEnjoyBase(ByVal portAddress As String)
        ' Disables one Enjoy port through the shared object; nothing else in this class changes.
        Try
            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                    Dim ibaseObject As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                    ibaseObject.Disable(portAddress)
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Enables a Base to poll, and starts the connection if necessary
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EnableEthernetBase(ByVal portAddress As String) As Boolean
        ' Same reconnect-then-enable logic as EnableProVoteBase, applied only to Ethernet port
        ' entries.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Enabling Ethernet Base: " & portAddress, String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(portAddress) Then
                    Dim vpBase As IBase = _baseDictionary.Item(portAddress)
                    If TypeOf (vpBase) Is DorravoEthernetPort Then
                        Dim vBase As DorravoEthernetPort = CType(_baseDictionary.Item(portAddress), DorravoEthernetPort)
                        If (vBase.BaseStatus = Enums.BaseStatus.Disconnected) Then
                            If vBase.Connect = False Then
                                Return False
                            End If
                        End If
                        'Enable the Base
                        RemoveHandler vBase.OnKeypadResponse, AddressOf Me.Port_OnKeypadResponse
                        AddHandler vBase.OnKeypadResponse, AddressOf Me.Port_OnKeypadResponse
                        vBase.Enable()

                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Disables a Base from polling
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Private Sub DisableEthernetBase(ByVal portAddress As String)
        ' Detaches the keypad handler and disables the Ethernet base while keeping it connected
        ' and in the dictionary.
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Disabling Ethernet Base: " & portAddress, String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(portAddress) Then
                    Dim vpBase As IBase = _baseDictionary.Item(portAddress)
                    If TypeOf (vpBase) Is DorravoEthernetPort Then
                        Dim newBase As DorravoEthernetPort = CType(_baseDictionary.Item(portAddress), DorravoEthernetPort)
                        RemoveHandler newBase.OnKeypadResponse, AddressOf Me.Port_OnKeypadResponse
                        newBase.Disable()
                    End If
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the enabled status of the Base with the given port address to false
    ''' </summary>
    ''' <param name="portAddress"></param>
    Private Sub DisableBaseInList(ByVal portAddress As String)
        ' Case-insensitive like DisconnectBaseInList; only IsEnabled changes, which
        ' Port_OnBaseProperties reads to re-apply the state when the base reports again.
        For Each newBase As Base In _baseList
            If portAddress.ToLower = newBase.BaseID.ToLower Then
                newBase.IsEnabled = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the enabled status of the Base with the given port address to true
    ''' </summary>
    ''' <param name="portAddress"></param>
    Private Sub EnableBaseInList(ByVal portAddress As String)
        ' Sets IsEnabled on every entry whose BaseID matches ignoring case, without touching the
        ' device.
        For Each BaseObject As Base In _baseList
            If portAddress.ToLower = BaseObject.BaseID.ToLower Then
                BaseObject.IsEnabled = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks all list entries of one family as enabled, judged by GetBaseType on each BaseID, after
    ''' that family's devices were enabled.
    ''' </summary>
    Private Sub EnableAllBaseInList(ByVal baseType As Enums.BaseType)
        For Each BaseObject As Base In _baseList
            If Me.GetBaseType(BaseObject.BaseID) = baseType Then
                BaseObject.IsEnabled = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' The disabling counterpart, used after the family's devices were disabled.
    ''' </summary>
    Private Sub DisableAllBaseInList(ByVal baseType As Enums.BaseType)
        For Each BaseObject As Base In _baseList
            If Me.GetBaseType(BaseObject.BaseID) = baseType Then
                BaseObject.IsEnabled = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' The polling flag is set even with no bases, but the poll ID and start index change only when
    ''' at least one base is stored, so with an empty dictionary _currentPollID keeps the previous
    ''' poll's value.
    ''' </summary>
    Private Sub SendOpenPollingMessageToAllBases(ByVal maxValidAnswerNumber As Integer, ByVal pollID As String)
        Try
            _isPollingOpened = True
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " Sending Open Polling Message To All Bases ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then

                _currentPollID = pollID
                ' Example: with 25 responses stored, the marker becomes 25, and votes appended at
                ' index 25 and later belong to this poll until it is closed.
                _currentPollMarker = _responseList.Count

                ' Keys include MYVOTE_KEY and ENJOY_KEY, so each shared object gets one open
                ' message that covers all of its bases.
                For Each baseID As String In _baseDictionary.Keys
                    SendOpenPollingMessageToBase(baseID, maxValidAnswerNumber, pollID)
                Next
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " Sent Open Polling Message To All Bases", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Missing keys and Nothing entries are skipped quietly; the open goes through the IBase
    ''' interface, so any stored base type receives it.
    ''' </summary>
    Private Sub SendOpenPollingMessageToBase(ByVal portAddress As String, ByVal maxValidAnswerNumber As Integer, ByVal pollID As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, portAddress & " - Sending Open Polling Message ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.ContainsKey(portAddress) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(portAddress)

                If Not ibaseObject Is Nothing Then

                    ibaseObject.SendOpenPollingMessageToBase(maxValidAnswerNumber, pollID)

                End If
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, portAddress & " - Sent Open Polling Message ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Every question type follows the same order: configure the question on each shared object
    ''' present, record it under the poll ID, then open polling everywhere; serial and Ethernet
    ''' bases only receive the maximum answer number, which for Choice is Options.
    ''' </summary>
    Private Sub OpenPollingFunction(ByVal Choice As QuestionTypes.Choice, ByVal pollID As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Setting Message Question Type ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim vBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                ' MyVote and Enjoy get identical Choice settings; either call is skipped when that
                ' family's key is absent.
                vBase.SetQuestionTypeToChoices(Choice.StartMode, Choice.lessEnabled, Choice.ModifyMode, Choice.OptionMode, Choice.SecracyMode, Choice.MaxOption, Choice.OptionalN)
            End If

            If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                Dim vBase As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                vBase.SetQuestionTypeToChoices(Choice.StartMode, Choice.lessEnabled, Choice.ModifyMode, Choice.OptionMode, Choice.SecracyMode, Choice.MaxOption, Choice.OptionalN)
            End If

            ' Recording the question before the open message lets OpenPolling(pollID) reopen this
            ' poll later with the same question type.
            AddUpdatePollQuestion(pollID, Choice)

            SendOpenPollingMessageToAllBases(Choice.Options, pollID)
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Message Question Type Has Been Set ", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub OpenPollingFunction(ByVal Grade As QuestionTypes.Grade, ByVal pollID As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Setting Message Question Type ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim vBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                vBase.SetQuestionTypeToGrade(Grade.StartMode, Grade.ModifyMode, Grade.SecracyMode, Grade.NumericalGrade)
            End If

            If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                Dim vBase As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                vBase.SetQuestionTypeToGrade(Grade.StartMode, Grade.ModifyMode, Grade.SecracyMode, Grade.NumericalGrade)
            End If

            AddUpdatePollQuestion(pollID, Grade)

            ' For a grade question the maximum valid answer passed to every base is
            ' NumericalGrade.
            SendOpenPollingMessageToAllBases(Grade.NumericalGrade, pollID)
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Message Question Type Has Been Set ", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub OpenPollingFunction(ByVal RushAnswer As QuestionTypes.RushAnswer, ByVal pollID As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Setting Message Question Type ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim vBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                vBase.SetQuestionTypeToRushAnswer(RushAnswer.StartMode)
            End If

            If _baseDictionary.ContainsKey(ENJOY_KEY) Then

                Dim vBase As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                vBase.SetQuestionTypeToRushAnswer(RushAnswer.StartMode)
            End If

            AddUpdatePollQuestion(pollID, RushAnswer)

            ' A rush-answer question carries no option count, so every base is opened with a fixed
            ' maximum of 9.
            SendOpenPollingMessageToAllBases(9, pollID)
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Message Question Type Has Been Set ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub OpenPollingFunction(ByVal Sequence As QuestionTypes.Sequence, ByVal pollID As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Setting Message Question Type ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim vBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                vBase.SetQuestionTypeToSequence(Sequence.StartMode, Sequence.lessEnabled, Sequence.ModifyMode, Sequence.OptionMode, Sequence.SecracyMode, Sequence.OptionalN, Sequence.OptionalCount)
            End If

            If _baseDictionary.ContainsKey(ENJOY_KEY) Then

                Dim vBase As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                vBase.SetQuestionTypeToSequence(Sequence.StartMode, Sequence.lessEnabled, Sequence.ModifyMode, Sequence.OptionMode, Sequence.SecracyMode, Sequence.OptionalN, Sequence.OptionalCount)
            End If

            AddUpdatePollQuestion(pollID, Sequence)

            ' Sequence questions open with OptionalN as the maximum valid answer.
            SendOpenPollingMessageToAllBases(Sequence.OptionalN, pollID)
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Message Question Type Has Been Set ", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub OpenPollingFunction(ByVal SignIn As QuestionTypes.SignIn, ByVal pollID As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Setting Message Question Type ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim vBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                vBase.SetQuestionTypeToSignIn(SignIn.SignInMode, SignIn.StartMode)
            End If

            If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                Dim vBase As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                vBase.SetQuestionTypeToSignIn(SignIn.SignInMode, SignIn.StartMode)
            End If

            AddUpdatePollQuestion(pollID, SignIn)

            ' Sign-in questions also use the fixed maximum 9.
            SendOpenPollingMessageToAllBases(9, pollID)
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Message Question Type Has Been Set ", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub OpenPollingFunction(ByVal Number As QuestionTypes.Number, ByVal pollID As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Setting Message Question Type ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim vBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                vBase.SetQuestionTypeToNumber(Number.NumberMode, Number.StartMode, Number.ModifyMode, Number.SecracyMode, Number.Min, Number.Max, Number.DefaultN)
            End If

            If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                Dim vBase As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                vBase.SetQuestionTypeToNumber(Number.NumberMode, Number.StartMode, Number.ModifyMode, Number.SecracyMode, Number.Min, Number.Max, Number.DefaultN)
            End If

            AddUpdatePollQuestion(pollID, Number)

            ' Number questions pass Max as the maximum valid answer.
            SendOpenPollingMessageToAllBases(Number.Max, pollID)

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Message Question Type Has Been Set ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub OpenPollingFunction(ByVal Message As QuestionTypes.Message, ByVal pollID As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Setting Message Question Type ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim vBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                vBase.SetQuestionTypeToMessage(Message.StartMode, Message.MessgaeKeyID, Message.MessageTxt)
            End If

            If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                Dim vBase As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                ' The Enjoy overload takes an extra argument, given the fixed value 120, before
                ' the key ID; the MyVote call has no counterpart to it.
                vBase.SetQuestionTypeToMessage(Message.StartMode, 120, Message.MessgaeKeyID, Message.MessageTxt)
            End If

            AddUpdatePollQuestion(pollID, Message)

            ' Message questions open with the fixed maximum 9, like rush-answer and sign-in
            ' questions.
            SendOpenPollingMessageToAllBases(9, pollID)
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Message Question Type Has Been Set ", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub OpenPollingFunction(ByVal TrueFalse As QuestionTypes.TrueFalse, ByVal pollID As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Setting Message Question Type ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim vBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                vBase.SetQuestionTypeToTrueFalse(TrueFalse.TrueFalseMode, TrueFalse.StartMode, TrueFalse.ModifyMode, TrueFalse.SecracyMode)
            End If

            If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                Dim vBase As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                vBase.SetQuestionTypeToTrueFalse(TrueFalse.TrueFalseMode, TrueFalse.StartMode, TrueFalse.ModifyMode, TrueFalse.SecracyMode)
            End If

            AddUpdatePollQuestion(pollID, TrueFalse)

            ' True/false questions open with a maximum of 2.
            SendOpenPollingMessageToAllBases(2, pollID)
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Message Question Type Has Been Set ", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub SendClosePollingMessageToBase(ByVal portAddress As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, portAddress & " - Sending Close Polling Message ", String.Empty, Enums.LogType.Information)

            ' Unknown keys and Nothing entries are skipped; the close is sent through IBase.
            If _baseDictionary.ContainsKey(portAddress) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(portAddress)
                If Not ibaseObject Is Nothing Then

                    ibaseObject.SendClosePollingMessageToBase()
                End If
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, portAddress & " - Sent Close Polling Message ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' This is fired in the IBase implementations after they have identified their baseID and have been configured to the correct base address.
    ''' This class will also loop through the Bases dictionary object to identify if all hardware according to this application is initialized based off the BaseID counters.
    ''' Once Initialization is complete we will invoke the OnHardwareInitializationComplete() event if the InitializationTimout object has not already been invoked.
    ''' </summary>
    ''' <param name="baseID"></param>
    ''' <remarks></remarks>
    Private Sub Port_OnBaseProperties(ByVal portAddress As String, ByVal baseID As Long, ByVal baseAddress As Long, ByVal baseFirmwareMajor As Long, ByVal baseFirmwareMinor As Long, ByVal baseSerialNumber As String, ByVal PollingMode As Long, ByRef PollingGroups As PollingGroup)
        Try
            Dim isBaseLicensed As Boolean = False
            Dim myVoteBaseConnected As Integer = 0


            ' Some reports come with no port, so the base ID is converted to its decimal string
            ' and used as the key; example: base ID 3 becomes "3", which GetBaseType classes as
            ' MyVote.
            If String.IsNullOrEmpty(portAddress) Then
                portAddress = baseID
            End If

            'Get Base type (mySU/SU/Enjoy)
            Dim baseType As Enums.BaseType = Me.GetBaseType(portAddress)

            'Checks if the Base is Licensed
            If EnforceLicensing Then
                ' Serials are upper-cased before lookup, so a report of "ab12" matches a licence
                ' entry "AB12"; with EnforceLicensing False every base counts as licensed.
                isBaseLicensed = licensingObj.BaseSerialList.Contains(baseSerialNumber.ToUpper())
            Else
                isBaseLicensed = True
            End If

            'Removing the PollingMode Part for MyVote & ProVotePort Base
            '-------- MyVote Base and ProVotePort Base -----------------
            If baseType = Enums.BaseType.MyVote Then
                ' For MyVote reports PollingMode carries the number of connected MyVote bases; it
                ' is kept in a local for the count check below and zeroed so subscribers see 0.
                ' Because it is a local, each report is compared with the count that report itself
                ' carried.
                myVoteBaseConnected = CInt(PollingMode)
                PollingMode = 0

                'Enjoy Base 
            ElseIf baseType = Enums.BaseType.Enjoy Then
                ' Enjoy reports keep their count in a field instead, so the latest Enjoy report
                ' sets the target for every later Enjoy comparison.
                _enjoyVoteBaseConnected = PollingMode
                PollingMode = 0
            End If
            '-----------------------------------------------------------

            If Not String.IsNullOrEmpty(baseSerialNumber) Then
                'Create a new Base object.
                Dim newBase As New Base
                ' Lookup uses an exact, case-sensitive BaseID match, unlike the list helpers;
                ' reports with an empty serial skip this whole bookkeeping block.
                Dim baseExists As Boolean = False
                ' The lock covers both the search and the Add, so two reports for the same new
                ' port can't both append an entry.
                SyncLock _baseList
                    For Each knownBase As Base In _baseList
                        If knownBase.BaseID = portAddress Then
                            newBase = knownBase
                            baseExists = True
                            Exit For
                        End If
                    Next
                    If Not baseExists Then
                        newBase.BaseID = portAddress
                        _baseList.Add(newBase)
                    End If
                End SyncLock
                ' These are refreshed on every report, and IsConnected follows the licence result,
                ' so an unlicensed base is listed as not connected.
                newBase.SerialNumber = baseSerialNumber
                newBase.Licensed = isBaseLicensed
                newBase.IsConnected = isBaseLicensed
                ' A first report enables MyVote and Enjoy bases through the shared objects; serial
                ' and Ethernet bases are enabled by their connect methods, and every new entry
                ' starts with IsEnabled True.
                If Not baseExists Then
                    If baseType = Enums.BaseType.MyVote Then
                        EnableMyVoteBase(portAddress)
                    ElseIf baseType = Enums.BaseType.Enjoy Then
                        EnableEnjoyBase(portAddress)
                    End If
                    newBase.IsEnabled = True

                ElseIf baseType = Enums.BaseType.MyVote Or baseType = Enums.BaseType.ProVotePort Or baseType = Enums.BaseType.Enjoy Then
                    If newBase.IsEnabled Then
                        EnableBase(portAddress)
                    Else
                        DisableBase(portAddress)
                    End If

                End If
            End If

            'Raise the Base properties event only if the base is lincesed.
            If isBaseLicensed Then
                RaiseEvent OnBaseProperties(portAddress, baseID, baseAddress, baseFirmwareMajor, baseFirmwareMinor, baseSerialNumber, PollingMode, PollingGroups)
                Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Base Licensed ", "Base Serial Number: " & baseSerialNumber, Enums.LogType.Information)
            Else
                Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "Base Not Licensed ", "Base Serial Number: " & baseSerialNumber, Enums.LogType.Warning)
                'Disconnected the Unlicensed Base
                If baseType = Enums.BaseType.MyVote Then
                    ' Unlicensed MyVote and Enjoy bases are only disabled, since their shared
                    ' object also serves other bases; any other base is fully disconnected, which
                    ' also removes its dictionary entry.
                    DisableMyVoteBase(portAddress)
                ElseIf baseType = Enums.BaseType.Enjoy Then
                    DisableEnjoyBase(portAddress)
                Else
                    DisconnectBase(portAddress)
                End If

            End If

            'Intialiazation code when we are ready to check if we are ready to fire our initialization complete event.
            If _raiseHardwareInitializationComplete Then
                If baseType = Enums.BaseType.MyVote Then
                    ' Example: three MyVote reports each carrying PollingMode 3 push the counter
                    ' to 1, 2 and 3, and only the third sets the flag; unlicensed reports are
                    ' counted too, while Ethernet reports never count.
                    _myVoteBaseCounter += 1
                    'initialization is only complete if you have accounted for all BaseID's and still had time remaining on the initialization timeout object.
                    If _myVoteBaseCounter = myVoteBaseConnected Then
                        'Set the MyVote Intialization Complete Flag to True
                        _myVoteInitializationComplete = True

                        HardwareInitializationCompleteCheckSub()
                    End If
                ElseIf baseType = Enums.BaseType.ProVotePort Then
                    ' Example: with four serial ports but two bases answering, the counter stops
                    ' at 2 and never equals 4, so only the timeout thread completes
                    ' initialization.
                    _proVoteBaseCounter += 1
                    If _proVoteBaseCounter = _proVoteBaseConnected Then
                        'Set the ProVote Intialization Complete Flag to True
                        _proVoteInitializationComplete = True

                        HardwareInitializationCompleteCheckSub()
                    End If

                ElseIf baseType = Enums.BaseType.Enjoy Then
                    _enjoyVoteBaseCounter += 1

                    ' Because a licensed Enjoy disconnect lowers the counter, a base that leaves
                    ' and reports again during initialization is not counted twice.
                    If _enjoyVoteBaseCounter = _enjoyVoteBaseConnected Then
                        'Set the Enjoy Intialization Complete Flag to True
                        _enjoyVoteInitializationComplete = True

                        HardwareInitializationCompleteCheckSub()
                    End If
                End If
            End If

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub Port_OnBaseAcknowledge(ByVal portAddress As String)
        Try
            ' The acknowledgement only produces a log entry; nothing else in this class depends on
            ' it.
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Acknowledged ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub Port_OnBaseDisconnectMyVote(ByVal baseID As Long)
        Try

            ' The list entry is matched by the base ID's decimal string, as Port_OnBaseProperties
            ' stored it; only a licensed entry supplies its serial and is marked disconnected, so
            ' an unlicensed base raises the event with an empty serial. The MyVote counter is not
            ' lowered here.
            Dim baseSerial As String = String.Empty
            Dim currentBaseItem As Base

            For Each currentBaseItem In _baseList
                If currentBaseItem.BaseID = baseID.ToString Then
                    If currentBaseItem.Licensed Then
                        baseSerial = currentBaseItem.SerialNumber
                        currentBaseItem.IsConnected = False
                    End If
                End If
            Next

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & baseID & " - Base unplugged ", String.Empty, Enums.LogType.Information)
            RaiseEvent OnBaseDisconnect(baseID, baseSerial)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub Port_OnBaseDisconnectEnjoy(ByVal baseID As Long, ByVal baseSerial As String)
        Try
            Dim currentBaseItem As Base

            ' Enjoy entries are matched by serial rather than ID; the event is raised for every
            ' disconnect, whether or not a licensed entry was found.
            For Each currentBaseItem In _baseList
                If currentBaseItem.SerialNumber = baseSerial Then
                    If currentBaseItem.Licensed Then
                        'Device is disconnected
                        _enjoyVoteBaseCounter -= 1

                        currentBaseItem.IsConnected = False
                    End If
                End If
            Next

            RaiseEvent OnBaseDisconnect(baseID, baseSerial)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub
    ''' <summary>
    ''' Event for the generic Bases to return the data when they havea response from a keypad.
    ''' Here we pass though the vote with the (keypadAddress,timeStamp,selectedOption) and add it to the API response list 
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <param name="baseID"></param>
    ''' <param name="keypadAddress"></param>
    ''' <param name="selectedOption"></param>
    Private Sub Port_OnKeypadResponse(ByVal sessionID As String, ByVal portAddress As String, ByVal baseID As Long, ByVal baseAddress As Long, ByVal keypadAddress As Long, ByVal keypadSerialNumber As Long, ByVal timeStamp As Long, ByVal batteryLevel As Long, ByVal firmwareVersionMajor As Long, ByVal firmwareVersionMinor As Long, ByVal selectedOption As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Vote is Received From KeyPad Address " & keypadAddress.ToString & " And Keypad Sr# " & keypadSerialNumber.ToString & " SelectedOption= " & selectedOption, String.Empty, Enums.LogType.Information)
            ' Every vote is stored, whether or not a poll is open; markers refer to list
            ' positions, so entries must only be appended between ClearAllResponses calls, never
            ' inserted or removed.
            SyncLock _responseList
                _responseList.Add(Utility.CreateVote(selectedOption, keypadAddress, keypadSerialNumber.ToString, timeStamp))
            End SyncLock
            RaiseEvent OnKeypadResponse(sessionID, portAddress, baseID, baseAddress, keypadAddress, keypadSerialNumber, timeStamp, batteryLevel, firmwareVersionMajor, firmwareVersionMinor, selectedOption)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' These relay handlers re-raise the MyVote object's configuration events unchanged, so
    ''' subscribers never handle the MyVote object directly; BasicFeatureHandler is Public, so
    ''' outside code can also raise BasicFeature through it.
    ''' </summary>
    Private Sub BaseManage_BaseConfig(ByVal BaseID As Long, ByVal BaseChannel As Long, ByVal KeyIDMin As Long, ByVal KeyIDMax As Long, ByVal RFPower As Long)
        RaiseEvent BaseConfig(BaseID, BaseChannel, KeyIDMin, KeyIDMax, RFPower)
    End Sub

    Public Sub BasicFeatureHandler(ByVal baseID As Long, ByVal keyReportMode As Long, ByVal keyOffTime As Long,
                                   ByVal backLightMode As Long, ByVal buzzerMode As Long, ByVal commitMode As Long)
        RaiseEvent BasicFeature(baseID, keyReportMode, keyOffTime, backLightMode, buzzerMode, commitMode)
    End Sub

    Private Sub BaseManage_MatchStatus(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
        RaiseEvent MatchStatus(KeyID, HModel, HVer, SVer, HSerial)
    End Sub

    Private Sub KeypadManage_KeyConfig(ByVal KeyID As Long, ByVal OffTime As Long)
        RaiseEvent KeyConfig(KeyID, OffTime)
    End Sub

    Private Sub KeyManage_KeyModelInfo(ByVal KeyID As Long, ByVal HModel As Long, ByVal HVer As Long, ByVal SVer As Long, ByVal HSerial As String)
        RaiseEvent KeyModelInfo(KeyID, HModel, HVer, SVer, HSerial)
    End Sub

    Private Sub BaseManage_MatchMode(ByVal baseID As Long, ByVal matchMode As Enums.BaseMatchMode, ByVal baseName As String)
        ' The object's match mode event is re-raised under the name BaseAddConfig with the same
        ' three values.
        RaiseEvent BaseAddConfig(baseID, matchMode, baseName)
    End Sub

    Private Function IsIPAddress(ByVal portAddress As String) As Boolean
        Try
            Dim pcount As Long = 0
            Dim pIsIP As Boolean = False
            Dim pIPArray As Object = Split(portAddress, ".", , vbTextCompare)
            If IsArray(pIPArray) Then
                Dim i As Long
                For i = LBound(pIPArray) To UBound(pIPArray)
                    pcount = pcount + 1
                    pIPArray(i) = CByte(pIPArray(i))
                Next
                If pcount = 4 Then
                    pIsIP = True
                End If
            End If
            Return pIsIP
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Later entries overwrite earlier ones for the same keypad serial, so each keypad keeps only
    ''' its last response in list order. Example: A voting 1, B voting 2, then A voting 3 gives A's
    ''' 3 and B's 2.
    ''' </summary>
    Private Function GetRecentResponseListPerKeyPad(responseList As List(Of Response)) As List(Of Response)
        Dim keyPadDictionary As New Dictionary(Of String, Response)
        For Each vEntry As Response In responseList
            If Not keyPadDictionary.ContainsKey(vEntry.KeypadSerial) Then
                keyPadDictionary.Add(vEntry.KeypadSerial, vEntry)
                Continue For
            End If
            keyPadDictionary(vEntry.KeypadSerial) = vEntry
        Next

        Dim rtnList As New List(Of Response)

        For Each vEntry As KeyValuePair(Of String, Response) In keyPadDictionary
            rtnList.Add(vEntry.Value)
        Next

        Return rtnList
    End Function

    ''' <summary>
    ''' This function will loop through every 1/10th of a second for the duration of our initialization timeout object.
    ''' If we get to the end without having hardware initialized we will force it here and fire our initialization complete event.
    ''' </summary>
    Private Sub hardwareInitializationThreadSub()
        ' Runs on the background thread started by ConnectAllBases; an abort arrives as
        ' ThreadAbortException, which the first Catch swallows so an early finish logs nothing.
        Try
            Dim pThreadSleepInterval As Integer = 100
            ' 15000 / 100 gives 150 naps of 100 ms, about 15 seconds in total; an Abort from
            ' ConnectAllBases or from the completion check ends the wait at once.
            Dim r As Integer = _hardwareInitializationTimeOut / pThreadSleepInterval
            For a As Integer = 1 To r
                System.Threading.Thread.Sleep(pThreadSleepInterval)
            Next

            ' Still pending after the wait means some family never reached its count, so all three
            ' flags are forced True and the check raises the event with whatever has reported by
            ' then.
            If _raiseHardwareInitializationComplete = True Then
                If _myVoteBaseCounter < 1 Then
                    ' The enjoy object will not be instantiated until after we invoke the myvote connect all feature we cannot remove it before then.
                    InstantiateEnjoyObject()
                End If

                _myVoteInitializationComplete = True
                _proVoteInitializationComplete = True
                _enjoyVoteInitializationComplete = True

                'Raise the event after we reach our timeout interval.
                HardwareInitializationCompleteCheckSub()
            End If

        Catch tai As Threading.ThreadAbortException
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub HardwareInitializationCompleteCheckSub()
        If _raiseHardwareInitializationComplete = True Then
            ' All three families must be complete. The flags and the MyVote and ProVote counters
            ' are reset first, so a base report arriving later finds
            ' _raiseHardwareInitializationComplete False and cannot raise the event a second time.
            If _myVoteInitializationComplete = True AndAlso _proVoteInitializationComplete = True AndAlso _enjoyVoteInitializationComplete = True Then
                ' We have all the hardware initialization complete so we can disable these conditions so we do not unexpectedly reach them again.
                _raiseHardwareInitializationComplete = False
                _myVoteInitializationComplete = False
                _proVoteInitializationComplete = False
                _enjoyVoteInitializationComplete = False


                ' The Enjoy counter is left as is; ConnectAllBases resets it, and licensed Enjoy
                ' disconnects keep lowering it.
                _myVoteBaseCounter = 0
                _proVoteBaseCounter = 0

                '------------------------------------------------------------------------------------------
                'to pass number of detected Bases along with number of enabled Bases
                ' Count the number of licensed bases
                Dim numberOfEnabledBases As Integer = 0
                ' Example: three list entries with two licensed give the event arguments 2 and 3;
                ' IsEnabled plays no part in the first count.
                Dim currentBaseItem As Base

                SyncLock _baseList
                    For Each currentBaseItem In _baseList
                        If currentBaseItem.Licensed Then
                            numberOfEnabledBases += 1
                        End If
                    Next
                End SyncLock
                RaiseEvent HardwareInitializationComplete(numberOfEnabledBases, _baseList.Count)
                ' Kill the thread since we have finished. 
                If Not hardwareInitializationThread Is Nothing Then
                    If hardwareInitializationThread.IsAlive Then
                        ' When the timeout thread itself reaches this point it is alive, so it
                        ' aborts itself after the event has been raised, and its own
                        ' ThreadAbortException catch ends it quietly.
                        hardwareInitializationThread.Abort()
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Private Function to check whether or not there already exists an entry in the message count dictionary.
    ''' </summary>
    ''' <param name="pollID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsPollIDExists(ByVal pollID As String) As Boolean
        ' Only ClosePolling adds IDs to _pollDictionary, so an ID exists here only after its poll
        ' has been closed once; the ID-taking OpenPolling overloads therefore reopen closed polls
        ' only.
        Return _pollDictionary.ContainsKey(pollID)
    End Function

    ''' <summary>
    ''' Draws IDs from Utility until one isn't used by a closed poll.
    ''' </summary>
    Private Function GetUniquePollID() As String
        Dim rtnPollID As String = Utility.GetPollID()
        While IsPollIDExists(rtnPollID)
            rtnPollID = Utility.GetPollID()
        End While
        Return rtnPollID
    End Function

    Private Sub AddUpdatePollQuestion(ByVal pollID As String, ByRef questionObject As QuestionTypes.Question)
        ' A reopened poll's question replaces the old one, so OpenPolling(pollID) uses the most
        ' recently opened question type for that ID.
        If _pollQuestionDictionary.ContainsKey(pollID) Then
            _pollQuestionDictionary(pollID) = questionObject
            Return
        End If
        _pollQuestionDictionary.Add(pollID, questionObject)
    End Sub

    Private Sub CheckPollingOpen()
        ' Every OpenPolling overload calls this first, so opening while a poll is open throws
        ' before any base is touched.
        If _isPollingOpened Then
            Throw New MelreTorPolling("Polling is already open.")
        End If
    End Sub

    ''' <summary>
    ''' Closes all polling sessions, and pulls the devices from which votes are going to be receieved.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ConnectAllBases()
        ' Polling is marked closed without ClosePolling, so no Marker is stored and no close
        ' message is sent for a poll still open at this point.
        Try

            'open first before closing the devices.
            _isPollingOpened = False


            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - start", String.Empty, Enums.LogType.Information)

            ' The timeout thread starts first but only reads the flags after sleeping the full 15
            ' seconds, so setting _raiseHardwareInitializationComplete a few lines later is in
            ' time. A timeout thread left from an earlier call is stopped first, so that it cannot
            ' complete this cycle early.
            If hardwareInitializationThread IsNot Nothing AndAlso hardwareInitializationThread.IsAlive Then
                hardwareInitializationThread.Abort()
            End If
            hardwareInitializationThread = New System.Threading.Thread(AddressOf hardwareInitializationThreadSub)
            hardwareInitializationThread.IsBackground = True
            ' IsBackground lets the process exit while the timeout thread is still sleeping.
            hardwareInitializationThread.Start()

            ' By removing the items from the baseList we introduce connection status bug. When we reconnect the bases they are not enabled for polling 
            ' The connected status is tracked via the baseList.IsConnected Flag on the base object
            'We calling DisconnectAllBases below before we call Connect functions which do a detection process for which Bases to connect to. 
            'by simply clearing the list we get a false indication of all bases as connected on a second call of this function.
            _baseList.Clear()

            ' All flags and counters are reset before any family connects, so reports raised
            ' during the connects below are counted toward this cycle only.
            _raiseHardwareInitializationComplete = True
            _myVoteInitializationComplete = False
            _proVoteInitializationComplete = False
            _enjoyVoteInitializationComplete = False
            _myVoteBaseCounter = 0
            _proVoteBaseCounter = 0
            _enjoyVoteBaseCounter = 0

            ' Serial, Enjoy and MyVote connections are dropped before scanning; Ethernet entries
            ' stay in the dictionary.
            If _baseDictionary.Count > 0 Then
                DisconnectAllProVoteBases()
                DisconnectAllEnjoyBases()
                DisconnectAllMyVoteBases()
            End If


            'To prevent the code from going to CreateDTO and sending the request
            'for base info to all ProVote ports, connect to bases selectively or if no base is connected then 
            'set the _proVoteInitializationComplete to true. And move connect ProVote bases at the end of connect
            'function for proper response.
            'GetAllSerialPorts - Get the Available Ports in the System

            _proVoteBaseConnected = Utility.GetAllSerialPorts().Length
            ' The serial scan only runs when ProvoteClicked.txt exists in the Dorravo folder under
            ' common application data and its first line is not empty. If ports exist but the scan
            ' is skipped, the ProVote flag stays False, and only the timeout completes
            ' initialization.
            If _proVoteBaseConnected > 0 Then
                Dim DorravoDir As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Dorravo"
                Dim ProvoteFilePath As String = Path.Combine(DorravoDir, "ProvoteClicked.txt")

                If System.IO.File.Exists(ProvoteFilePath) Then
                    Dim PVCChkEnable As String = String.Empty
                    ' The Using block closes the reader before the scan starts, and only the first
                    ' line is read.
                    Using sr As StreamReader = New StreamReader(ProvoteFilePath)
                        PVCChkEnable = sr.ReadLine()
                    End Using

                    If Not String.IsNullOrEmpty(PVCChkEnable) Then
                        Me.ConnectAllProVoteBases()
                    End If
                End If
            Else
                ' With no serial ports at all there is nothing to wait for, so the serial family
                ' counts as complete immediately.
                _proVoteInitializationComplete = True
            End If

            ' Enjoy bases are tried first; the counter is above 0 only if Enjoy reports reached
            ' Port_OnBaseProperties before ConnectAll returned, otherwise Enjoy handlers are
            ' removed and MyVote bases are connected instead.
            Me.ConnectAllEnjoyBases()
            If _enjoyVoteBaseCounter < 1 Then 'If there is no Enjoy device connected then add all the mydevice
                RemoveEnjoyObjectEventHandlers()
                Me.ConnectAllMyVoteBases()
            End If

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        Finally
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - end", String.Empty, Enums.LogType.Information)

        End Try
    End Sub

    ''' <summary>
    ''' Connects to a specific portAddress base
    ''' If the portAddresses is Ethernet and some bases are already connected but new bases are added,
    ''' the function will disconnect bases that aren't in portAddresses and connect to the new
    ''' As yet unconected bases
    ''' </summary>
    ''' <param name="portAddress">like this "Com1,Com2" the portName could be   ip,ip or com,com or baseid,baseid                   </param>
    Public Sub Connect(ByVal portAddress As String)
        Dim baseType As Enums.BaseType
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Base Type: " & baseType.ToString & " - Connect ", String.Empty, Enums.LogType.Information)

            ' Addresses are split on commas and hyphens, but the family is judged from the whole
            ' string, with "com" checked first; example: "COM1,COM2" connects COM1 and COM2 as
            ' serial bases, while a string with no "com", no "hid" and no four-part address goes
            ' to the MyVote branch, which splits it with Utility.SplitString instead.
            Dim portsSplit As Char() = New Char() {","c, "-"c}
            Dim baseSplit As String() = portAddress.Split(portsSplit, StringSplitOptions.RemoveEmptyEntries)

            If Not (portAddress Is Nothing) Then
                ' logical operations that will be used to avoid trying to connect to the incorrect base
                If Me.GetBaseType(portAddress) = Enums.BaseType.Ethernet Then
                    For Each Port As String In baseSplit
                        ConnectEthernetPort(Port.Trim())
                    Next
                ElseIf Me.GetBaseType(portAddress) = Enums.BaseType.ProVotePort Then
                    For Each Port As String In baseSplit
                        ConnectSerialBase(Port.Trim())
                    Next
                ElseIf Me.GetBaseType(portAddress) = Enums.BaseType.Enjoy Then
                    For Each Port As String In baseSplit
                        ConnectEnjoy(Port.Trim())
                    Next
                Else
                    baseSplit = Utility.SplitString(portAddress)
                    For Each Port As String In baseSplit
                        ConnectMyVote(Port.Trim())
                    Next
                End If
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Base Type: " & baseType.ToString & " - Connected ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)

        End Try
    End Sub

    ''' <summary>
    ''' Scans for available devices on all serial devices and disconnects any previously connected bases
    ''' </summary>
    Public Sub ConnectAllProVoteBases()
        ' Each serial port is probed in turn: the shared DTO and SerialPort take the port name, a
        ' fresh manager and comm object are built from the DTO, a base-information request is
        ' written, the scan waits one second, and the probe connection is closed before the port
        ' is handed to ConnectSerialBase.
        Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - start", String.Empty, Enums.LogType.Information)
        ' Removing earlier serial entries first means ConnectSerialBase sees each port as new and
        ' attaches fresh handlers instead of just requesting information.
        DisconnectAllProVoteBases()
        Dim ports As String() = Utility.GetAllSerialPorts()

        'Base connection on requied port instead of all the ports.
        '----------------------------------------------------------
        Dim strProvotePort As String
        For Each strProvotePort In ports

            ' The DTO is one object reused for every port, so its port name must be set before the
            ' manager and comm object are built from it.
            objdto.PortName = strProvotePort
            objSerialPort.PortName = strProvotePort

            'Creation of object is moved inside the loop from the defination part. Without it the process was not working.
            objPortManager = New SerialPortManager(objdto)
            objSerialPortComm = New SerialPortComm(objdto, objPortManager)

            ' Published through the Shared field before the probe, so code reading portName while
            ' the reply is awaited sees this port.
            portName = strProvotePort
            ' A port that can't be opened or written is logged and closed, and the scan goes on.
            Try
                objSerialPortComm.Connect()
                ' SendMessage writes through objSerialPortComm, which must have been created and
                ' connected just above.
                SendMessage(Enums.MessageTypeCodes.RequestBaseInformation)
                ' The one-second pause gives the base time to answer before Finally closes the
                ' probe connection.
                Threading.Thread.Sleep(1000)
            Catch ex As Exception
                Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & strProvotePort & " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Finally
                ' Disconnect runs after both success and failure, so ConnectSerialBase below opens
                ' the port through its own object.
                objSerialPortComm.Disconnect()
            End Try

            ' isDetectedBasePVC is typed Object, so CBool converts it; it is set back to True
            ' afterwards so each port starts its probe from the same state.
            If CBool(isDetectedBasePVC) Then
                ConnectSerialBase(strProvotePort)
            End If
            isDetectedBasePVC = True
        Next
        '----------------------------------------------------------

        Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - end", String.Empty, Enums.LogType.Information)
    End Sub

    ''' <summary>
    ''' Public overload that passes a device type and a key ID range to ConnectBase; the
    ''' shared-object setup matches the private ConnectEnjoy, including the release and
    ''' re-initialization of child objects on every call.
    ''' </summary>
    Public Function ConnectEnjoy(ByVal deviceType As Enums.EnjoyDeviceType, portAddress As String, ByVal minID As Integer, ByVal maxID As Integer) As Boolean

        Dim bRtn As Boolean = False

        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - start Connecting Enjoy portAddress: " & portAddress & " - ", String.Empty, Enums.LogType.Information)

            'We need to make sure that we do not add duplicate event handlers which is what would happen if we just added them again.
            'That is the reason for this initial removal call.
            InstantiateEnjoyObject()

            If Not _baseDictionary.ContainsKey(ENJOY_KEY) Then
                SyncLock _baseDictionary
                    _baseDictionary.Add(ENJOY_KEY, enjoyBaseObj)
                End SyncLock
            End If

            Dim ibaseObject As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
            bRtn = ibaseObject.ConnectBase(deviceType, portAddress, minID, maxID)

            If bRtn Then
                Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Connected Enjoy Base portAddress: " & portAddress & " -  ", String.Empty, Enums.LogType.Information)
            Else
                Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Failed to Connect Enjoy Base portAddress: " & portAddress & " -  ", String.Empty, Enums.LogType.Information)
            End If

            Return bRtn

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connects to all MyVote Bases
    ''' </summary>
    Public Sub ConnectAllMyVoteBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - start", String.Empty, Enums.LogType.Information)

            ' Disconnecting first closes and removes any old MyVote entry, so ConnectAll below
            ' works with a fresh dictionary entry and freshly wired handlers.
            DisconnectAllMyVoteBases()

            InstantiateMyVoteObject()

            If Not _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                SyncLock _baseDictionary
                    _baseDictionary.Add(MYVOTE_KEY, myVoteBaseObj)
                End SyncLock
            End If
            Dim MyVoteBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
            ' All MyVote bases in the range "1-8" are connected in one call; their reports then
            ' arrive one by one through Port_OnBaseProperties.
            MyVoteBase.ConnectAll("1-8")

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - MyVote BaseID: 1-8 - Connected ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        Finally
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - end", String.Empty, Enums.LogType.Information)

        End Try
    End Sub

    ''' <summary>
    ''' Connects to all Enjoy Bases
    ''' </summary>
    Public Sub ConnectAllEnjoyBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - start", String.Empty, Enums.LogType.Information)

            ' Same order as ConnectAllMyVoteBases: drop the old entry, reattach handlers and child
            ' objects, re-add the key, then connect every Enjoy base.
            DisconnectAllEnjoyBases()
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - After DisconnectAllEnjoyBases ", String.Empty, Enums.LogType.Information)

            InstantiateEnjoyObject()
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - After InstantiateEnjoyObject ", String.Empty, Enums.LogType.Information)

            If Not _baseDictionary.ContainsKey(ENJOY_KEY) Then
                SyncLock _baseDictionary
                    _baseDictionary.Add(ENJOY_KEY, enjoyBaseObj)
                End SyncLock

            End If

            Dim iBaseObject As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - before iBaseObject.ConnectAll ", String.Empty, Enums.LogType.Information)

            iBaseObject.ConnectAll()

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        Finally
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - end", String.Empty, Enums.LogType.Information)

        End Try
    End Sub

    ''' <summary>
    ''' Disconnects a specific base and marks it as disconnected in the base list
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Public Sub DisconnectBase(ByVal portAddress As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " -  Disconnecting ", String.Empty, Enums.LogType.Information)
            ' Dispatches by GetBaseType, then marks every matching list entry as not connected
            ' even when the device call found nothing to disconnect; shared MyVote and Enjoy
            ' entries stay in the dictionary.
            Dim baseType As Enums.BaseType = GetBaseType(portAddress)
            If baseType = Enums.BaseType.Ethernet Then
                DisconnectEthernetBase(portAddress)
            ElseIf baseType = Enums.BaseType.ProVotePort Then
                DisconnectProVoteBase(portAddress)
            ElseIf baseType = Enums.BaseType.MyVote Then
                DisconnectMyVoteBase(portAddress)
            ElseIf baseType = Enums.BaseType.Enjoy Then
                DisconnectEnjoy(portAddress)
            End If
            DisconnectBaseInList(portAddress)
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Disconnected ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Closes all polling sessions, and pulls the devices from which votes are going to be receieved.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisconnectAllBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnecting All ", String.Empty, Enums.LogType.Information)

            ' Polling is marked closed without sending close messages or storing a Marker; each
            ' base is then disabled and disconnected before the dictionary is emptied in one step.
            _isPollingOpened = False
            If _baseDictionary.Count > 0 Then
                ' Nothing inside the loop adds or removes keys, so enumerating Keys directly works
                ' here; the Clear comes after the loop.
                For Each portAddress As String In _baseDictionary.Keys
                    Dim ibaseObject As IBase = _baseDictionary.Item(portAddress)
                    If Not ibaseObject Is Nothing Then
                        If portAddress = MYVOTE_KEY Then
                            Dim mvIBase As MyVote = CType(ibaseObject, MyVote)
                            ' The MyVote object gets CloseBaseConnection before the shared Disable
                            ' and DisConnect; this branch also resets the Enjoy counter.
                            mvIBase.CloseBaseConnection()
                            DisconnectAllBaseInList(Enums.BaseType.MyVote)
                            _enjoyVoteBaseCounter = 0
                        ElseIf portAddress = ENJOY_KEY Then
                            DisconnectAllBaseInList(Enums.BaseType.Enjoy)
                        Else
                            'Remove Event Handlers for the port Base.
                            RemoveHandler ibaseObject.OnBaseProperties, AddressOf Port_OnBaseProperties
                            RemoveHandler ibaseObject.OnKeypadResponse, AddressOf Port_OnKeypadResponse
                        End If

                        'Disable the Base.  Causes a port shutdown.
                        ibaseObject.Disable()

                        'Close connection to the base but does not stop port.
                        ibaseObject.DisConnect()
                        DisconnectBaseInList(portAddress)
                    End If
                Next

                _baseDictionary.Clear()
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects all Enjoy Bases
    ''' </summary>
    Public Sub DisconnectAllEnjoyBases()

        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " Disconnect All Enjoy Bases ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                    ' The order is disable, disconnect, remove the key, mark list entries, then
                    ' release handlers and child objects; the object itself stays in enjoyBaseObj
                    ' for reuse.
                    Dim enjoyBaseObject As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                    'Disable the Base.  Causes a port shutdown.
                    enjoyBaseObject.Disable() 'should disable the common listener

                    'Close connection to the base but does not stop port.
                    enjoyBaseObject.DisConnect()
                    _baseDictionary.Remove(ENJOY_KEY)

                    DisconnectAllBaseInList(Enums.BaseType.Enjoy)

                    RemoveEnjoyObjectEventHandlers()
                End If
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "  Disconnected All Enjoy Bases ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects all MyVote Bases
    ''' </summary>
    Public Sub DisconnectAllMyVoteBases()

        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " Disconnect All MyVote Bases ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                    ' Same teardown as DisconnectAllEnjoyBases with CloseBaseConnection first;
                    ' this path resets _enjoyVoteBaseCounter too, as DisconnectAllBases does in
                    ' its MyVote branch.
                    Dim ibaseObject As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                    ibaseObject.CloseBaseConnection()
                    'Disable the Base.  Causes a port shutdown.
                    ibaseObject.Disable() 'should disable the common listener

                    'Close connection to the base but does not stop port.
                    ibaseObject.DisConnect()
                    _baseDictionary.Remove(MYVOTE_KEY)

                    DisconnectAllBaseInList(Enums.BaseType.MyVote)
                    _enjoyVoteBaseCounter = 0
                    RemoveMyVoteObjectEventHandlers()
                End If
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "  Disconnected All MyVote Bases ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects all ProVoteBases
    ''' </summary>
    Public Sub DisconnectAllProVoteBases()

        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnect All SerialBases All ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                ' Keys are copied to an array first because DisconnectProVoteBase removes entries,
                ' and changing a Dictionary while enumerating its Keys throws
                ' InvalidOperationException.
                Dim baseID(_baseDictionary.Keys.Count - 1) As String
                _baseDictionary.Keys.CopyTo(baseID, 0)
                For Each Port As String In baseID
                    DisconnectProVoteBase(Port)
                Next

                DisconnectAllBaseInList(Enums.BaseType.ProVotePort)
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Enables a Base to poll
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EnableBase(ByVal portAddress As String) As Boolean
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Enabling ", String.Empty, Enums.LogType.Information)

            ' get the base type
            Dim baseType As Enums.BaseType = GetBaseType(portAddress)

            'enable the base in the list
            EnableBaseInList(portAddress)

            ' The list entry is marked enabled before the device call, so it reads enabled even
            ' when the device call returns False; unknown families return False.
            If baseType = Enums.BaseType.Ethernet Then
                Return EnableEthernetBase(portAddress)
            ElseIf baseType = Enums.BaseType.ProVotePort Then
                Return EnableProVoteBase(portAddress)
            ElseIf baseType = Enums.BaseType.MyVote Then
                Return EnableMyVoteBase(portAddress)
            ElseIf baseType = Enums.BaseType.Enjoy Then
                Return EnableEnjoyBase(portAddress)
            End If
            Return False
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try

    End Function

    ''' <summary>
    ''' Checks the connection status of all devices and reconnects if necessary
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnableAllBases()
        Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Enable All Bases Start", String.Empty, Enums.LogType.Information)

        ' Each key is routed by kind: the shared keys enable every base of that family at once,
        ' and port keys go through EnableBase, which may reconnect a disconnected serial or
        ' Ethernet base.
        If _baseDictionary.Count > 0 Then
            For Each BaseID As String In _baseDictionary.Keys
                If BaseID = MYVOTE_KEY Then
                    EnableAllMyVoteBases()
                ElseIf BaseID = ENJOY_KEY Then
                    EnableAllEnjoyBases()
                Else
                    EnableBase(BaseID)
                End If
            Next
        End If

        Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Enable All Bases End", String.Empty, Enums.LogType.Information)
    End Sub

    Public Sub EnableAllProVoteBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnect All SerialBases All ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                For Each BaseID As String In _baseDictionary.Keys
                    ' Every key is passed; EnableProVoteBase acts only on DorravoSerialPort
                    ' entries.
                    EnableProVoteBase(BaseID)
                Next
                ' List flags are set for every ProVote entry even when a port's reconnect failed.
                EnableAllBaseInList(Enums.BaseType.ProVotePort)
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the connection status of all MyVote devices and reconnects if necessary
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnableAllMyVoteBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnect All SerialBases All ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                    Dim ibaseObject As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                    ' Enable without an argument enables every base the MyVote object handles, and
                    ' the list follows for the whole family.
                    ibaseObject.Enable()
                    EnableAllBaseInList(Enums.BaseType.MyVote)
                End If
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the connection status of all Enjoy devices and reconnects if necessary
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnableAllEnjoyBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "  Enable All Enjoy bases ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                    Dim ibaseObject As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                    ' Enables all Enjoy bases through the shared object, then marks the whole
                    ' Enjoy family enabled in the list.
                    ibaseObject.Enable()
                    EnableAllBaseInList(Enums.BaseType.Enjoy)
                End If
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "  Enabled All ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the connection status of all devices and reconnects if necessary
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnableAllEthernetBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnect All SerialBases All ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                For Each BaseID As String In _baseDictionary.Keys
                    ' Every key is passed; EnableEthernetBase acts only on DorravoEthernetPort
                    ' entries.
                    EnableEthernetBase(BaseID)
                Next
                ' Entries are marked for the Ethernet family after every key has been tried,
                ' including keys that belong to other families.
                EnableAllBaseInList(Enums.BaseType.Ethernet)
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Disables a Base from polling
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Public Sub DisableBase(ByVal portAddress As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Disabling ", String.Empty, Enums.LogType.Information)

            ' get the base type
            Dim baseType As Enums.BaseType = GetBaseType(portAddress)
            ' Unlike EnableBase, the device is disabled first and the list entry updated after.
            If baseType = Enums.BaseType.Ethernet Then
                DisableEthernetBase(portAddress)
            ElseIf baseType = Enums.BaseType.ProVotePort Then
                DisableProVoteBase(portAddress)
            ElseIf baseType = Enums.BaseType.MyVote Then
                DisableMyVoteBase(portAddress)
            ElseIf baseType = Enums.BaseType.Enjoy Then
                DisableEnjoyBase(portAddress)
            End If

            'disable the base in the list
            DisableBaseInList(portAddress)

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Disabling End ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Disables all connected bases from polling
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisableAllBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Disable All Bases Start", String.Empty, Enums.LogType.Information)
            If _baseDictionary.Count > 0 Then
                ' Each shared key disables its whole family, and port keys go through DisableBase.
                For Each BaseID As String In _baseDictionary.Keys
                    If BaseID = MYVOTE_KEY Then
                        DisableAllMyVoteBases()
                    ElseIf BaseID = ENJOY_KEY Then
                        DisableAllEnjoyBases()
                    Else
                        DisableBase(BaseID)
                    End If
                Next
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Disable All Bases End", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Sub DisableAllProVoteBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnect All SerialBases All ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                For Each BaseID As String In _baseDictionary.Keys
                    ' Every key is passed; DisableProVoteBase acts only on DorravoSerialPort
                    ' entries.
                    DisableProVoteBase(BaseID)
                Next
                ' Every ProVote list entry is marked disabled after all keys were passed through.
                DisableAllBaseInList(Enums.BaseType.ProVotePort)
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Sub DisableAllMyVoteBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnect All SerialBases All ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                    Dim ibaseObject As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                    ' Disables every base served by the MyVote object, then the whole family in
                    ' the list.
                    ibaseObject.Disable()
                    DisableAllBaseInList(Enums.BaseType.MyVote)
                End If
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Sub DisableAllEnjoyBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "  Disable All Enjoy Bases", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                If _baseDictionary.ContainsKey(ENJOY_KEY) Then
                    Dim ibaseObject As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                    ' Disables every base served by the Enjoy object, then the whole family in the
                    ' list.
                    ibaseObject.Disable()
                    DisableAllBaseInList(Enums.BaseType.Enjoy)
                End If
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, "  Disabled All Enjoy Bases ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Sub DisableAllEthernetBases()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnect All SerialBases All ", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                For Each BaseID As String In _baseDictionary.Keys
                    ' Every key is passed; DisableEthernetBase acts only on DorravoEthernetPort
                    ' entries.
                    DisableEthernetBase(BaseID)
                Next
                ' Ethernet list entries are marked disabled after every key was tried.
                DisableAllBaseInList(Enums.BaseType.Ethernet)
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " " & " Disconnected All ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Sub OpenPolling(ByVal pollID As String)
        ' Reopens a closed poll with its stored question; the question's runtime type name picks
        ' the overload, so a question of a type not named here opens nothing and raises no error.
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If

        Dim vQuestion As QuestionTypes.Question
        vQuestion = _pollQuestionDictionary(pollID)
        If Not vQuestion Is Nothing Then
            Dim TypeName As String = vQuestion.GetType.Name
            Select Case TypeName
                Case "Choice"
                    OpenPollingFunction(CType(vQuestion, QuestionTypes.Choice), pollID)
                Case "Grade"
                    OpenPollingFunction(CType(vQuestion, QuestionTypes.Grade), pollID)
                Case "Message"
                    OpenPollingFunction(CType(vQuestion, QuestionTypes.Message), pollID)
                Case "Number"
                    OpenPollingFunction(CType(vQuestion, QuestionTypes.Number), pollID)
                Case "RushAnswer"
                    OpenPollingFunction(CType(vQuestion, QuestionTypes.RushAnswer), pollID)
                Case "Sequence"
                    OpenPollingFunction(CType(vQuestion, QuestionTypes.Sequence), pollID)
                Case "SignIn"
                    OpenPollingFunction(CType(vQuestion, QuestionTypes.SignIn), pollID)
                Case "TrueFalse"
                    OpenPollingFunction(CType(vQuestion, QuestionTypes.TrueFalse), pollID)
            End Select
        End If
    End Sub

    Public Sub OpenPolling(ByVal maxResponseValue As Integer, ByVal pollID As String)
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If
        ' Builds a Choice with only Options set, leaving every other Choice setting at its
        ' default.
        Dim Choice As New QuestionTypes.Choice
        Choice.Options = maxResponseValue
        OpenPollingFunction(Choice, pollID)
    End Sub

    ''' <summary>
    ''' Each ID-taking overload reopens a closed poll with a new question, which replaces the one
    ''' stored for that ID.
    ''' </summary>
    Public Sub OpenPolling(ByVal Choice As QuestionTypes.Choice, ByVal pollID As String)
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If
        OpenPollingFunction(Choice, pollID)
    End Sub

    Public Sub OpenPolling(ByVal Grade As QuestionTypes.Grade, ByVal pollID As String)
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If
        OpenPollingFunction(Grade, pollID)
    End Sub

    Public Sub OpenPolling(ByVal RushAnswer As QuestionTypes.RushAnswer, ByVal pollID As String)
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If
        OpenPollingFunction(RushAnswer, pollID)
    End Sub

    Public Sub OpenPolling(ByVal Sequence As QuestionTypes.Sequence, ByVal pollID As String)
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If
        OpenPollingFunction(Sequence, pollID)
    End Sub

    Public Sub OpenPolling(ByVal SignIn As QuestionTypes.SignIn, ByVal pollID As String)
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If
        OpenPollingFunction(SignIn, pollID)
    End Sub

    Public Sub OpenPolling(ByVal Number As QuestionTypes.Number, ByVal pollID As String)
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If
        OpenPollingFunction(Number, pollID)
    End Sub

    Public Sub OpenPolling(ByVal Message As QuestionTypes.Message, ByVal pollID As String)
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If
        OpenPollingFunction(Message, pollID)
    End Sub

    Public Sub OpenPolling(ByVal TrueFalse As QuestionTypes.TrueFalse, ByVal pollID As String)
        CheckPollingOpen()
        If Not IsPollIDExists(pollID) Then
            Throw New MelreTorPollID("Poll ID: " & pollID & "  does not exist.")
        End If
        OpenPollingFunction(TrueFalse, pollID)
    End Sub

    Public Function OpenPolling() As String
        CheckPollingOpen()
        ' The parameterless form opens a 10-option choice poll under a new ID; each nested
        ' overload calls CheckPollingOpen again, which changes nothing.
        Return OpenPolling(10)
    End Function

    Public Function OpenPolling(ByVal maxResponseValue As Integer) As String
        CheckPollingOpen()
        Dim Choice As New QuestionTypes.Choice
        Choice.Options = maxResponseValue
        Return OpenPolling(Choice)
    End Function

    Public Function OpenPolling(ByVal Choice As QuestionTypes.Choice) As String
        CheckPollingOpen()
        ' A fresh ID is drawn for every new poll, and the caller needs it later for GetResponses
        ' or WriteXMLAgainstPollID once the poll is closed.
        Dim myPollID As String = Me.GetUniquePollID()
        OpenPollingFunction(Choice, myPollID)
        Return myPollID
    End Function

    Public Function OpenPolling(ByVal Grade As QuestionTypes.Grade) As String
        CheckPollingOpen()
        Dim myPollID As String = Me.GetUniquePollID()
        OpenPollingFunction(Grade, myPollID)
        Return myPollID
    End Function

    Public Function OpenPolling(ByVal RushAnswer As QuestionTypes.RushAnswer) As String
        CheckPollingOpen()
        Dim myPollID As String = Me.GetUniquePollID()
        OpenPollingFunction(RushAnswer, myPollID)
        Return myPollID
    End Function

    Public Function OpenPolling(ByVal Sequence As QuestionTypes.Sequence) As String
        CheckPollingOpen()
        Dim myPollID As String = Me.GetUniquePollID()
        OpenPollingFunction(Sequence, myPollID)
        Return myPollID
    End Function

    Public Function OpenPolling(ByVal SignIn As QuestionTypes.SignIn) As String
        CheckPollingOpen()
        Dim myPollID As String = Me.GetUniquePollID()
        OpenPollingFunction(SignIn, myPollID)
        Return myPollID
    End Function

    Public Function OpenPolling(ByVal Number As QuestionTypes.Number) As String
        CheckPollingOpen()
        Dim myPollID As String = Me.GetUniquePollID()
        OpenPollingFunction(Number, myPollID)
        Return myPollID
    End Function

    Public Function OpenPolling(ByVal Message As QuestionTypes.Message) As String
        CheckPollingOpen()
        Dim myPollID As String = Me.GetUniquePollID()
        OpenPollingFunction(Message, myPollID)
        Return myPollID
    End Function

    Public Function OpenPolling(ByVal TrueFalse As QuestionTypes.TrueFalse) As String
        CheckPollingOpen()
        Dim myPollID As String = Me.GetUniquePollID()
        OpenPollingFunction(TrueFalse, myPollID)
        Return myPollID
    End Function


    Public Sub ClosePolling()
        ' Closing when nothing is open throws before any base is touched.
        If Not _isPollingOpened Then
            Throw New MelreTorPolling("No polling session is open.")
        End If

        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " Sending ", String.Empty, Enums.LogType.Information)
            ' The flag is cleared before the marker is stored, and stays cleared even if recording
            ' or a close message throws.
            _isPollingOpened = False
            ' With no bases stored nothing is recorded, so a poll opened and closed without bases
            ' leaves no ID in _pollDictionary.
            If _baseDictionary.Count > 0 Then
                ' Example: the poll opened at 25 and 40 responses are now stored, so the Marker
                ' has OffSet 25 and Count 15; a first close stores its Marker even with Count 0,
                ' which registers the ID, while later closes add only non-empty Markers.
                If _responseList.Count >= _currentPollMarker Then
                    Dim vMarker As New Marker
                    vMarker.Count = _responseList.Count - _currentPollMarker
                    vMarker.OffSet = _currentPollMarker
                    If _pollDictionary.ContainsKey(_currentPollID) Then
                        If vMarker.Count > 0 Then
                            _pollDictionary(_currentPollID).Add(vMarker)
                        End If
                    Else
                        Dim vList As New List(Of Marker)
                        vList.Add(vMarker)
                        _pollDictionary.Add(_currentPollID, vList)
                    End If
                End If
                ' The close goes to every key, so each shared object closes polling for all its
                ' bases at once.
                For Each baseID As String In _baseDictionary.Keys
                    SendClosePollingMessageToBase(baseID)
                Next
            End If

            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " Sent ", String.Empty, Enums.LogType.Information)

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)

        End Try
    End Sub

    ''' <summary>
    ''' Declared without an As clause, so callers receive the PollingGroup typed as Object; each
    ''' argument is copied to the property of the same name.
    ''' </summary>
    Public Function CreatePollingGroup(ByVal OneToHundred As Boolean, ByVal HundredOneToTwoHundred As Boolean, ByVal TwoHundredOneToThreeHundred As Boolean, ByVal ThreeHundredOneToFourHundred As Boolean, ByVal FourHundredOneToFiveHundred As Boolean)
        Dim PollingGroup As New PollingGroup
        PollingGroup.OneToHundred = OneToHundred
        PollingGroup.HundredOneToTwoHundred = HundredOneToTwoHundred
        PollingGroup.TwoHundredOneToThreeHundred = TwoHundredOneToThreeHundred
        PollingGroup.ThreeHundredOneToFourHundred = ThreeHundredOneToFourHundred
        PollingGroup.FourHundredOneToFiveHundred = FourHundredOneToFiveHundred
        Return PollingGroup
    End Function


    ''' <summary>
    ''' Returns Nothing when the port isn't a key or an exception was logged; MyVote base IDs aren't
    ''' keys, so they reach the shared object only through MYVOTE_KEY itself.
    ''' </summary>
    Public Function GetPollingGroups(ByVal portAddress As String) As PollingGroup
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Get Key Polling Of Group of " & portAddress, String.Empty, Enums.LogType.Information)
            If _baseDictionary.ContainsKey(portAddress) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(portAddress)
                If Not ibaseObject Is Nothing Then
                    Return ibaseObject.KeypadPollingGroups
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unknown keys are ignored without an error; the groups are applied through IBase.
    ''' </summary>
    Public Sub SetPollingGroups(ByVal portAddress As String, pollingGroup As PollingGroup)

        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Setting Keypad Polling Groups of " & portAddress, String.Empty, Enums.LogType.Information)
            If _baseDictionary.ContainsKey(portAddress) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(portAddress)
                If Not ibaseObject Is Nothing Then
                    ibaseObject.SetGroups(pollingGroup)
                End If
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Keypad Polling Groups of " & portAddress & " Have Been Set ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Returns CanWriteXML's code and writes nothing unless it is 0; every closed poll is written,
    ''' even one whose ranges produced no responses, and the file is written once after all polls
    ''' are in memory.
    ''' </summary>
    Public Function WriteXMLAllResponses(ByVal TargetXMLFile As String, ByVal OnlyMostRecentPerKeypad As Boolean) As Int16
        Try
            Dim xmlResult As Int16 = CanWriteXML()
            If xmlResult = 0 Then
                'convert the poll dictionary to xmlDictionary
                For Each pollDictionaryEntry As KeyValuePair(Of String, List(Of Marker)) In _pollDictionary

                    Dim vList As New List(Of Response) 'create a new list for each iteration WAS CLEARING AND REUSING THE SAME LIST AND FOREACH MARKER' BEING IN THE SAME POLLS

                    For Each vMarker As Marker In pollDictionaryEntry.Value
                        If _responseList.Count > vMarker.OffSet Then
                            vList.AddRange(_responseList.GetRange(vMarker.OffSet, vMarker.Count))
                            ' With OnlyMostRecentPerKeypad, the accumulated list is reduced after
                            ' each Marker is added, so the result keeps each keypad's latest
                            ' response across all of the poll's Markers.
                            If OnlyMostRecentPerKeypad Then
                                vList = GetRecentResponseListPerKeyPad(vList)
                            End If
                        End If
                    Next
                    XMLManager.WriteToMemory(pollDictionaryEntry.Key, vList)
                Next
                XMLManager.WriteXMLToFileStream(TargetXMLFile)
            End If
            Return xmlResult
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Throw ex
        End Try
    End Function

    Public Function WriteXMLAgainstPollID(ByVal TargetXMLFile As String, ByVal PollID As String, ByVal OnlyMostRecentPerKeypad As Boolean) As Int16
        Try
            Dim xmlResult As Int16 = CanWriteXML()
            If xmlResult = 0 Then
                Dim vList As List(Of Response) = GetResponsesAgainstPollID(OnlyMostRecentPerKeypad, PollID)
                ' An ID with no responses writes no file but still returns 0; since CanWriteXML
                ' refuses while a poll is open, only stored Markers feed the list.
                If vList.Count > 0 Then
                    XMLManager.WriteToMemory(PollID, vList)
                    XMLManager.WriteXMLToFileStream(TargetXMLFile)
                End If
            End If
            Return xmlResult
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Throw ex
        End Try
    End Function

    Public Function WriteXMLAfterMarker(ByVal TargetXMLFile As String, ByVal OnlyMostRecentPerKeypad As Boolean) As Int16
        Try
            Dim xmlResult As Int16 = CanWriteXML()
            If xmlResult = 0 Then
                'convert the poll dictionary to xmlDictionary
                For Each pollDictionaryEntry As KeyValuePair(Of String, List(Of Marker)) In _pollDictionary

                    Dim vList As New List(Of Response)

                    For Each vMarker As Marker In pollDictionaryEntry.Value
                        If _responseList.Count > vMarker.OffSet Then
                            ' Each marker range is clipped to start at _responseListMarker.
                            ' Example: a marker with OffSet 10 and Count 8 covers 10-17. With the
                            ' marker at 14, only 14-17 (4 items) are written; at 18 or later,
                            ' nothing is; at 10 or before, the whole range is.
                            If _responseListMarker > vMarker.OffSet Then
                                If _responseListMarker < vMarker.OffSet + vMarker.Count Then
                                    vList.AddRange(_responseList.GetRange(_responseListMarker, vMarker.OffSet + vMarker.Count - _responseListMarker))
                                End If
                            Else
                                vList.AddRange(_responseList.GetRange(vMarker.OffSet, vMarker.Count))
                            End If
                        End If
                    Next

                    ' Unlike WriteXMLAllResponses, polls whose clipped ranges are empty are left
                    ' out, and the per-keypad reduction runs once after all Markers are gathered.
                    If vList.Count > 0 Then
                        If OnlyMostRecentPerKeypad Then
                            vList = GetRecentResponseListPerKeyPad(vList)
                        End If
                        XMLManager.WriteToMemory(pollDictionaryEntry.Key, vList)
                    End If
                Next
                XMLManager.WriteXMLToFileStream(TargetXMLFile)
            End If
            Return xmlResult
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Throw ex
        End Try
    End Function

    Public Function CanWriteXML() As Int16
        ' The empty check comes first, so an empty list with a poll open returns -1, not -2.
        If _responseList.Count = 0 Then
            Return -1
        End If
        If _isPollingOpened Then
            Return -2
        End If
        Return 0
    End Function

    Public Function GetResponses(ByVal OnlyMostRecentPerKeypad As Boolean) As List(Of Response)
        ' Reads the current poll: its stored Markers plus, while it is open, everything since it
        ' opened.
        Return GetResponsesAgainstPollID(OnlyMostRecentPerKeypad, _currentPollID)
    End Function

    Public Function GetResponses(ByVal OnlyMostRecentPerKeypad As Boolean, ByVal PollID As String) As List(Of Response)
        Return GetResponsesAgainstPollID(OnlyMostRecentPerKeypad, PollID)
    End Function

    Public Function GetResponses(ByVal OnlyMostRecentPerKeypad As Boolean, ByVal SetMarker As Boolean) As List(Of Response)
        Dim rtnResponseList As New List(Of Response)
        If SetMarker Then
            ' Example: _lastResponseIndex 10, _currentPollMarker 25 and 40 responses give indexes
            ' 25 to 39 (15 items) and move both _lastResponseIndex and _responseListMarker to 40;
            ' a later call with 43 stored returns 3 items. The start never falls before the
            ' current poll's start.
            Dim startIndex As Integer = _lastResponseIndex
            If _currentPollMarker > startIndex Then
                startIndex = _currentPollMarker
            End If
            _lastResponseIndex = _responseList.Count
            rtnResponseList.AddRange(_responseList.GetRange(startIndex, _lastResponseIndex - startIndex))
            If OnlyMostRecentPerKeypad Then
                rtnResponseList = GetRecentResponseListPerKeyPad(rtnResponseList)
            End If
            _responseListMarker = _lastResponseIndex
            Return rtnResponseList
        End If
        ' Without SetMarker no index moves, and the current poll is read by ID.
        Return GetResponsesAgainstPollID(OnlyMostRecentPerKeypad, _currentPollID)
    End Function

    ''' <summary>
    ''' Gets the responses from marker till now.
    ''' </summary>
    ''' <param name="OnlyMostRecentPerKeypad"></param>
    ''' <returns></returns>
    Public Function GetResponsesAfterMarker(ByVal OnlyMostRecentPerKeypad As Boolean) As List(Of Response)
        Dim rtnResponseList As New List(Of Response)
        ' The end index is stored so SetResponseMarker can later advance to exactly what was
        ' returned. Example: marker 5 and 12 responses return indexes 5 to 11; after
        ' SetResponseMarker the marker is 12 even if 15 are stored by then, so indexes 12 to 14
        ' come next time.
        _lastResponseMarkerIndex = _responseList.Count
        rtnResponseList = _responseList.GetRange(_responseListMarker, _lastResponseMarkerIndex - _responseListMarker)
        If OnlyMostRecentPerKeypad Then
            rtnResponseList = GetRecentResponseListPerKeyPad(rtnResponseList)
        End If
        Return rtnResponseList
    End Function

    ''' <summary>
    ''' Gets the Responses for a Particular Poll ID
    ''' </summary>
    ''' <param name="OnlyMostRecentPerKeypad"></param>
    ''' <param name="PollID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetResponsesAgainstPollID(ByVal OnlyMostRecentPerKeypad As Boolean, ByVal PollID As String) As List(Of Response)
        Dim rtnResponseList As New List(Of Response)
        If _pollDictionary.ContainsKey(PollID) Then
            Dim vList As List(Of Marker) = _pollDictionary(PollID)
            For Each vMarker As Marker In vList
                ' Example: Markers (0, 5) and (20, 3), plus an open poll with this ID that began
                ' at 30 while 34 are stored, give 5 + 3 + 4 = 12 responses before any reduction.
                If _responseList.Count > vMarker.OffSet Then
                    rtnResponseList.AddRange(_responseList.GetRange(vMarker.OffSet, vMarker.Count))
                End If
            Next
        End If
        'code modification was added because of the complexity involved in dealing with Current Polling. This deals with both cases.
        If _isPollingOpened AndAlso PollID = _currentPollID Then
            rtnResponseList.AddRange(_responseList.GetRange(_currentPollMarker, _responseList.Count - _currentPollMarker))
        End If
        If OnlyMostRecentPerKeypad Then
            rtnResponseList = GetRecentResponseListPerKeyPad(rtnResponseList)
        End If
        Return rtnResponseList
    End Function

    ''' <summary>
    ''' Simply sets the marker for get responses after marker.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetResponseMarker()
        ' Moves the marker only to the end index recorded by the last GetResponsesAfterMarker, so
        ' calling it twice in a row has no further effect.
        _responseListMarker = _lastResponseMarkerIndex
    End Sub

    Public Function GetAllResponses(ByVal OnlyMostRecentPerKeypad As Boolean) As List(Of Response)
        Dim rtnResponseList As New List(Of Response)
        ' Without the reduction the live list itself is returned, not a copy.
        If OnlyMostRecentPerKeypad Then
            rtnResponseList = Me.GetRecentResponseListPerKeyPad(_responseList)
        Else
            rtnResponseList = _responseList
        End If
        Return rtnResponseList
    End Function

    Public Sub ClearAllResponses()
        ' Indexes are zeroed before SetResponseMarker runs, so it copies 0 into
        ' _responseListMarker; polling state and _currentPollID are untouched, so an open poll
        ' continues with its start at 0.
        _responseList.Clear()
        _pollDictionary.Clear()
        _pollQuestionDictionary.Clear()
        _lastResponseMarkerIndex = 0
        _lastResponseIndex = 0
        _currentPollMarker = 0
        SetResponseMarker()
    End Sub

    ''' <summary>
    ''' Sets Base Identification Properties
    ''' This method is used to write Base ID and Base address
    ''' each Base should possess unique ID and address
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <param name="baseID"></param>
    Public Function SetBaseProperties(ByVal portAddress As String, ByVal baseID As String, Optional ByVal baseAddress As String = "", Optional ByVal rfPower As Enums.RFPower = Enums.RFPower.RF_Default) As Boolean
        Dim rtnBool As Boolean = False
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Set Base Identification of " & portAddress, String.Empty, Enums.LogType.Information)
            ' Serial bases are written through IBase; for MyVote the three strings are converted
            ' to Long for SetConfig, so all must hold numbers, including baseAddress whose default
            ' is empty, and a failed conversion is logged and rethrown. Enjoy returns the result
            ' of writing the serial; Ethernet ports fall through to False.
            Dim baseType As Enums.BaseType = GetBaseType(portAddress)
            'Serial Base
            If baseType = Enums.BaseType.ProVotePort AndAlso _baseDictionary.ContainsKey(portAddress) Then
                Dim serialBase As IBase = _baseDictionary.Item(portAddress)
                If Not serialBase Is Nothing Then
                    serialBase.SetBaseIdentificationProperties(baseID, baseAddress)
                    rtnBool = True
                End If
                'MyVote Base
            ElseIf baseType = Enums.BaseType.MyVote AndAlso _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim mvIBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                ' When the ID changes, the old list entry is dropped so the next report, keyed by
                ' the new ID, creates a fresh entry that starts enabled.
                If portAddress.Trim() <> baseID.Trim() Then
                    Dim bRemoveBase As Base = Nothing
                    For Each baseItem As Base In _baseList
                        If baseItem.BaseID = portAddress Then
                            bRemoveBase = baseItem
                            Exit For
                        End If
                    Next
                    If Not bRemoveBase Is Nothing Then
                        _baseList.Remove(bRemoveBase)
                    End If
                End If
                mvIBase.SetConfig(CType(portAddress, Long), CType(baseID, Long), CType(baseAddress, Long), 1, 200, rfPower)
                rtnBool = True

                'Enjoy Base
            ElseIf baseType = Enums.BaseType.Enjoy AndAlso _baseDictionary.ContainsKey(ENJOY_KEY) Then
                Dim enjoyIBase As Enjoy = CType(_baseDictionary.Item(ENJOY_KEY), Enjoy)
                rtnBool = enjoyIBase.WriteDeviceSerialNumber(portAddress, baseID)
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
            Throw ex
        End Try
        Return rtnBool
    End Function

    ''' <summary>
    ''' Send request for base info to a specific base. Requests are settled asynchronously since comm ports use byte-code communication and do not have a single polling base to read/write
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <remarks></remarks>
    Public Sub RequestBaseInformation(ByVal portAddress As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Requesting base info of " & portAddress, String.Empty, Enums.LogType.Information)

            Dim baseType As Enums.BaseType = GetBaseType(portAddress)
            ' A stored key, including MYVOTE_KEY and ENJOY_KEY, gets the no-argument request; a
            ' MyVote base ID that isn't a key goes to the shared object with that ID, and an Enjoy
            ' port that isn't a key gets nothing. Replies arrive later through the property event.
            If _baseDictionary.ContainsKey(portAddress) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(portAddress)
                If Not ibaseObject Is Nothing Then
                    ibaseObject.RequestBaseInformation()
                End If
            ElseIf baseType = Enums.BaseType.MyVote AndAlso _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim mvIBase As MyVote = CType(_baseDictionary.Item(MYVOTE_KEY), MyVote)
                mvIBase.RequestBaseInformation(portAddress)
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Requesting base info of " & portAddress & " end", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Read the serial number of Enjoy Base
    ''' </summary>
    Public Function ReadDeviceSerialNumber(port As String, ByRef serialNumber As String, isDefault As Boolean) As Boolean
        Dim rtnBool As Boolean = False
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Requesting serial number info of " & port, String.Empty, Enums.LogType.Information)
            ' Only Enjoy ports fill serialNumber here; for any other base only a request is sent
            ' and serialNumber is left as passed, with the reply arriving later through
            ' OnBaseProperties. True means no exception, not that a serial was read.
            If GetBaseType(port) = Enums.BaseType.Enjoy Then
                enjoyBaseObj.ReadDeviceSerialNumber(port, serialNumber, isDefault)
            Else
                RequestBaseInformation(port)
            End If
            rtnBool = True
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Requesting serial number info of " & port & " end", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
        Return rtnBool
    End Function

    ''' <summary>
    ''' Send request for base info to all connected bases
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RequestAllBasesInformation()
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Requesting base info of all bases", String.Empty, Enums.LogType.Information)

            If _baseDictionary.Count > 0 Then
                ' Each key gets one request, so the shared keys cover all MyVote or all Enjoy
                ' bases with a single call each.
                For Each portAddress As String In _baseDictionary.Keys
                    RequestBaseInformation(portAddress)
                Next
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Requesting base info of all bases end", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether the devices is currently polling our Bases.  If opened then functions calculating PollingStatus on the device will do nothing.
    ''' </summary>
    ''' <param name="portAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsPollingOpened(ByVal portAddress As String) As Boolean
        Dim rtnBool As Boolean = False
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Enabling ", String.Empty, Enums.LogType.Information)
            ' Asks the base object itself, which can differ from this class's own polling flag;
            ' MyVote base IDs and Enjoy ports aren't keys, so they yield False.
            If _baseDictionary.ContainsKey(portAddress) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(portAddress)
                If Not ibaseObject Is Nothing Then
                    rtnBool = ibaseObject.IsPollingOpened
                End If
            End If
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - " & portAddress & " - Enabling End ", String.Empty, Enums.LogType.Information)
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
        Return rtnBool
    End Function

    ''' <summary>
    ''' Returns List of all Bases.
    ''' </summary>
    ''' <param name="includeDisabledBases">Boolean E-Flag to filter base list</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBases(ByVal includeDisabledBases As Boolean) As List(Of Base)
        'Return the complete list.
        If includeDisabledBases Then
            ' The full list is returned live; the filtered list is a new list of licensed bases,
            ' and IsEnabled plays no part in either.
            Return _baseList
        Else
            Dim licensedBaseList As New List(Of Base)
            'Just return licensed Bases that we can use for polling.
            For Each BaseItem As Base In _baseList
                If BaseItem.Licensed Then
                    licensedBaseList.Add(BaseItem)
                End If
            Next
            Return licensedBaseList
        End If
    End Function

    ''' <summary>
    ''' Determines the Base type based of its Base Key.
    ''' </summary>
    ''' <param name="portAddress" >like this "Com1,Com2" the portName could be   ip,ip or com,com or baseid,baseid </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBaseType(ByRef portAddress As String) As Enums.BaseType
        Try
            If portAddress.ToLower.Contains("com") Then
                Return Enums.BaseType.ProVotePort
            ElseIf IsIPAddress(portAddress) Then
                Return Enums.BaseType.Ethernet
            ElseIf portAddress.ToLower.Contains("hid") Then
                Return Enums.BaseType.Enjoy
            Else
                Return Enums.BaseType.MyVote
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Function

    ''' <summary>
    ''' SetAppID Method takes upto 6 interger paramters and sets the License Folder for each 
    ''' GetAppID and if valid license file found it loads all the SerialNumbers
    ''' </summary>
    ''' <param name="appIDs"></param>
    ''' <remarks></remarks>
    Public Sub SetAppID(ByVal ParamArray appIDs As Integer())
        ' Replaces the whole ID list, then loads serials; call it before connecting, because each
        ' base's licence is judged when its report arrives, and listed bases aren't rechecked
        ' until they report again.
        licensingObj.versionAppID.Clear()
        For iterator As Integer = 0 To appIDs.Length - 1
            licensingObj.versionAppID.Add(appIDs(iterator))
        Next

        licensingObj.LoadSerialNumbers()
    End Sub

    Public Sub SetBasicFeature(ByVal portAddress As String, ByVal KeyReportMode As Long, ByVal KeyOffTime As Long, ByVal BackLightMode As Long, ByVal BuzzerMode As Long, ByVal CommitMode As Long)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Get Key Polling Of Group of " & portAddress, String.Empty, Enums.LogType.Information)
            ' Both conditions are evaluated because And doesn't short-circuit; the setting applies
            ' only to MyVote IDs, and any reply arrives through the relayed events rather than a
            ' return value.
            If _baseDictionary.ContainsKey(MYVOTE_KEY) And (GetBaseType(portAddress) = Enums.BaseType.MyVote) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(MYVOTE_KEY)
                If Not ibaseObject Is Nothing Then
                    Dim myVoteBase As MyVote = CType(ibaseObject, MyVote)
                    myVoteBase.SetBasicFeature(portAddress, KeyReportMode, KeyOffTime, BackLightMode, BuzzerMode, CommitMode)
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Sub GetConfig(ByVal portAddress As String)
        Try
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Get Key Polling Of Group of " & portAddress, String.Empty, Enums.LogType.Information)
            ' Same MyVote-only guard as SetBasicFeature; the request returns nothing, so results
            ' come back only as events.
            If _baseDictionary.ContainsKey(MYVOTE_KEY) And (GetBaseType(portAddress) = Enums.BaseType.MyVote) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(MYVOTE_KEY)
                If Not ibaseObject Is Nothing Then
                    Dim myVoteBase As MyVote = CType(ibaseObject, MyVote)
                    myVoteBase.GetConfig(portAddress)
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Sub KeypadRemoteOff(ByVal keypadID As Long)
        Try
            ' Sent through the shared MyVote object; no base ID is passed with the keypad ID.
            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(MYVOTE_KEY)
                If Not ibaseObject Is Nothing Then
                    Dim myVoteBase As MyVote = CType(ibaseObject, MyVote)
                    myVoteBase.KeypadRemoteOff(keypadID)
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Sub GetBasicFeature(ByVal baseID As String)
        Try
            ' Only the MyVote object handles this; with no MyVote entry the call does nothing.
            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(MYVOTE_KEY)
                If Not ibaseObject Is Nothing Then
                    Dim myVoteBase As MyVote = CType(ibaseObject, MyVote)
                    myVoteBase.GetBasicFeature(baseID)
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Function StartMatch(ByVal baseID As String) As Boolean
        Try
            ' False means no MyVote object is stored or an exception was logged; otherwise the
            ' object's own result is returned.
            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(MYVOTE_KEY)
                If Not ibaseObject Is Nothing Then
                    Dim myVoteBase As MyVote = CType(ibaseObject, MyVote)
                    Return myVoteBase.StartMatch(baseID)
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
        Return False
    End Function

    Public Function StopMatch() As Boolean
        Try
            ' Same rule as StartMatch: False without a MyVote entry or after a logged exception,
            ' otherwise the object's result.
            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(MYVOTE_KEY)
                If Not ibaseObject Is Nothing Then
                    Dim myVoteBase As MyVote = CType(ibaseObject, MyVote)
                    Return myVoteBase.StopMatch()
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
        Return False
    End Function

    Public Function KeypadSetConfig(ByVal keyID As Long, ByVal offTime As Long, Optional ByVal portAddress As String = "") As Boolean
        Dim rtnBool As Boolean = False
        Try
            ' An empty portAddress classifies as MyVote. The MyVote path sends the setting but
            ' leaves the result False; the Enjoy path sets only the keypad ID, ignores offTime,
            ' and reports True when SetKeypadID returns more than 0. A keyID beyond the Integer
            ' range makes CInt throw, which is logged and gives False.
            Dim baseType As Enums.BaseType = Me.GetBaseType(portAddress)
            If baseType = Enums.BaseType.MyVote Then
                If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                    Dim ibaseObject As IBase = _baseDictionary.Item(MYVOTE_KEY)
                    If Not ibaseObject Is Nothing Then
                        Dim myVoteBase As MyVote = CType(ibaseObject, MyVote)
                        myVoteBase.KeypadSetConfig(keyID, offTime)
                    End If
                End If
            ElseIf baseType = Enums.BaseType.Enjoy Then
                If (Not enjoyBaseObj Is Nothing) Then
                    If enjoyBaseObj.SetKeypadID(portAddress, CInt(keyID)) > 0 Then
                        rtnBool = True
                    End If
                End If
            End If

        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
        Return rtnBool
    End Function

    Public Sub KeypadGetModelInfo()
        Try
            ' Asks the MyVote object for keypad model information; any result arrives through the
            ' relayed events.
            If _baseDictionary.ContainsKey(MYVOTE_KEY) Then
                Dim ibaseObject As IBase = _baseDictionary.Item(MYVOTE_KEY)
                If Not ibaseObject Is Nothing Then
                    Dim myVoteBase As MyVote = CType(ibaseObject, MyVote)
                    myVoteBase.KeypadGetModelInfo()
                End If
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Function ResetDeviceSerialNumber(port As String) As Boolean

        Dim rtnBool As Boolean = False
        Try
            ' Uses the field directly, so it acts only after an Enjoy object has been created and
            ' returns False otherwise.
            If (Not enjoyBaseObj Is Nothing) Then
                rtnBool = enjoyBaseObj.ResetDeviceSerialNumber(port)
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
        Return rtnBool
    End Function

    Public Sub SetBaseMatchMode(ByVal baseID As Long, ByVal matchMode As Enums.BaseMatchMode, ByVal baseName As String)
        Try
            ' Uses myVoteBaseObj rather than the dictionary, so it still reaches the MyVote object
            ' after its entry was removed by a disconnect.
            If Not myVoteBaseObj Is Nothing Then
                myVoteBaseObj.SetMatchMode(baseID, matchMode, baseName)
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Public Sub GetBaseMatchMode(ByVal baseID As Long)
        Try
            ' Also goes through the field, so it works whether or not MYVOTE_KEY is stored; any
            ' reply comes back as an event.
            If Not myVoteBaseObj Is Nothing Then
                myVoteBaseObj.GetMatchMode(baseID)
            End If
        Catch ex As Exception
            Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Exception: " & ex.Message, "Details: " & ex.StackTrace, Enums.LogType.Errors)
        End Try
    End Sub

    Private Sub SendMessage(ByVal messageType As Enums.MessageTypeCodes)
        Dim pPayload As Payload = New Payload()
        Logging.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, " - Sending Message '" &
                   messageType.ToString & "'", String.Empty, Enums.LogType.Information)

        pPayload.MessageTypeCode = messageType
        ' FormatForSending turns the payload, which holds only the message type, into the bytes
        ' written to the probe connection.
        Dim pToSend() As Byte = pPayload.FormatForSending

        ' objSerialPortComm is only created in ConnectAllProVoteBases, so calling this before
        ' any probe throws NullReferenceException.
        objSerialPortComm.Write(pToSend)
        BaseController.isPVCConnectCalled = True 'Added to filter the PVC connect function call from Enjoy connect function.
    End Sub
End Class
