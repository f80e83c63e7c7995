''' <summary>
''' Wraps the Windows DDEML client API so the program can talk to one DDE server through one
''' conversation. The constructor creates a DDEML instance with DDECallback as its callback, then
''' connects to a service and topic. After that, DDE_Request reads item values synchronously, and
''' DDE_StartAdvise and DDE_StopAdvise open and close hot links, which are tracked in
''' Hot_Advise_Items. Advise data arrives in DDECallback, is decoded with code page 1255 and, while
''' IsHot is set, is raised through the Advise event. One shared lock serializes requests and advise
''' handling across every instance, and Dispose must disconnect before the instance ID and string
''' handles are released.
''' </summary>
Class DDE_Control
#Region " MsgsAndEventsDef "

    Private Const MAGIC_NUMBER As Byte = 3S

    'DDE errors                      Value  
    Private Const DMLERR_NO_ERROR As Byte = &H0
    ''' <summary>
    ''' These codes are what ReturnLastError matches against the value DdeGetLastError returns for
    ''' this instance.
    ''' </summary>
    Private Const DMLERR_ADVACKTIMEOUT As Integer = &H4000
    Private Const DMLERR_BUSY As Integer = &H4001
    Private Const DMLERR_DATAACKTIMEOUT As Integer = &H4002
    Private Const DMLERR_DLL_NOT_INITIALIZED As Integer = &H4003
    Private Const DMLERR_DLL_USAGE As Integer = &H4004
    Private Const DMLERR_EXECACKTIMEOUT As Integer = &H4005
    Private Const DMLERR_INVALIDPARAMETER As Integer = &H4006
    Private Const DMLERR_LOW_MEMORY As Integer = &H4007
    Private Const DMLERR_MEMORY_ERROR As Integer = &H4008
    Private Const DMLERR_NOTPROCESSED As Integer = &H4009
    Private Const DMLERR_NO_CONV_ESTABLISHED As Integer = &H400A
    Private Const DMLERR_POKEACKTIMEOUT As Integer = &H400B
    Private Const DMLERR_POSTMSG_FAILED As Integer = &H400C
    Private Const DMLERR_REENTRANCY As Integer = &H400D
    Private Const DMLERR_SERVER_DIED As Integer = &H400E
    Private Const DMLERR_SYS_ERROR As Integer = &H400F
    Private Const DMLERR_UNADVACKTIMEOUT As Integer = &H4010
    Private Const DMLERR_UNFOUND_QUEUE_ID As Integer = &H4011

    ' String handle constants
    Private Const DNS_REGISTER As Long = &H1
    Private Const DNS_UNREGISTER As Long = &H2

    ' Transaction type constants
    Private Const XCLASS_BOOL As Long = &H1000
    Private Const XCLASS_DATA As Long = &H2000
    Private Const XCLASS_FLAGS As Long = &H4000
    ''' <summary>
    ''' The trailing &amp; makes this a Long literal of 32768; without it, &amp;H8000 is an Integer
    ''' literal of -32768, and every XTYP value built with it would change sign.
    ''' </summary>
    Private Const XCLASS_NOTIFICATION As Long = &H8000&
    Private Const XTYPF_NOBLOCK As Long = &H2
    ''' <summary>
    ''' Each transaction type ORs a type code with class and flag bits, for example &amp;H10 Or
    ''' &amp;H4000 = &amp;H4010. DDECallback compares uType against these exact values, so they must
    ''' keep the DDEML numbers.
    ''' </summary>
    Private Const XTYP_ADVDATA As Long = (&H10 Or XCLASS_FLAGS)
    Private Const XTYP_ADVREQ As Long = (&H20 Or XCLASS_DATA Or XTYPF_NOBLOCK)
    Private Const XTYP_ADVSTART As Long = (&H30 Or XCLASS_BOOL)
    Private Const XTYP_ADVSTOP As Long = (&H40 Or XCLASS_NOTIFICATION)
    Private Const XTYPF_NODATA As Long = &H8004&
    ''' <summary>
    ''' &amp;H60 Or &amp;H1000 Or &amp;H2 gives &amp;H1062.
    ''' </summary>
    Private Const XTYP_CONNECT As Long = (&H60 Or XCLASS_BOOL Or XTYPF_NOBLOCK)

    Private Const XTYP_CONNECT_CONFIRM As Long = (&H70 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Private Const XTYP_DISCONNECT As Long = (&HC0 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)

    Private Const XTYP_ERROR As Long = (&H2 Or XCLASS_NOTIFICATION)
    Private Const XTYP_EXECUTE As Long = (&H50 Or XCLASS_FLAGS)
    Private Const XTYP_MASK As Long = &HF0
    Private Const XTYP_MONITOR As Long = (&HF0 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Private Const XTYP_POKE As Long = (&H90 Or XCLASS_FLAGS)
    Private Const XTYP_REGISTER As Long = (&HA0 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    ''' <summary>
    ''' &amp;HB0 Or &amp;H2000 gives &amp;H20B0, the type myRequest sends to ask for one item's
    ''' current value.
    ''' </summary>
    Private Const XTYP_REQUEST As Long = (&HB0 Or XCLASS_DATA)
    Private Const XTYP_SHIFT As Byte = &H4S
    Private Const XTYP_UNREGISTER As Long = (&HD0 Or XCLASS_NOTIFICATION Or XTYPF_NOBLOCK)
    Private Const XTYP_WILDCONNECT As Long = (&HE0 Or XCLASS_DATA Or XTYPF_NOBLOCK)
    Private Const XTYP_XACT_COMPLETE As Long = (&H80 Or XCLASS_NOTIFICATION)

    ' Code page constants
    Private Const CP_WINANSI As Long = 1004
    ''' <summary>
    ''' CP_WINANSI is the code page passed to every string-handle call here, matching the Ansi
    ''' marshaling of DdeCreateStringHandle and DdeQueryString.
    ''' </summary>
    Private Const CP_WINUNICODE As Long = 1200

    ' Clipboard format constants
    Private Const CF_TEXT As Long = 1

    ' Callback filter flags
    Private Const CBF_SKIP_ALLNOTIFICATIONS As Long = &H3C0000

    ' Application command constants
    Private Const APPCLASS_MONITOR As Long = &H1
    ''' <summary>
    ''' DDE_Init combines APPCMD_CLIENTONLY with MF_SENDMSGS and MF_POSTMSGS as the afCmd flags of
    ''' DdeInitialize.
    ''' </summary>
    Private Const APPCMD_CLIENTONLY As Long = &H10

    ' Monitor flag constants
    Private Const MF_CALLBACKS As Long = &H8000000
    Private Const MF_CONV As Long = &H40000000
    Private Const MF_ERRORS As Long = &H10000000
    Private Const MF_HSZ_INFO As Long = &H1000000
    Private Const MF_LINKS As Long = &H20000000
    Private Const MF_POSTMSGS As Long = &H4000000
    Private Const MF_SENDMSGS As Long = &H2000000

    ' Time-out constants
    Private Const TIMEOUT_ASYNC As Long = &HFFFF&

    ' Transaction ID constant
    Private Const QID_SYNC As Long = &HFFFF&

    ' Other DDE constants
    Private Const DDE_FACK As Long = &H8000&
    Private Const DDE_FBUSY As Long = &H4000
    Private Const DDE_FNOTPROCESSED As Long = &H0

    ' Callback enable cmds
    Const EC_ENABLEALL As Long = 0
    ''' <summary>
    ''' DDE_Pause passes EC_DISABLE and DDE_Resume passes EC_ENABLEALL to DdeEnableCallback for the
    ''' current conversation.
    ''' </summary>
    Const EC_DISABLE As Long = &H8

#End Region

#Region "DdeAppDefnitions"

#Region "Declarations - Callbacks"

    ''' <summary>
    ''' The parameter list matches the DDEML callback signature. Native code receives a function
    ''' pointer built from an instance of this delegate.
    ''' </summary>
    Private Delegate Function DdeCallbackDelegate _
            (ByVal uType As Integer, ByVal uFmt As Integer, _
             ByVal hConv As IntPtr, ByVal hsz1 As IntPtr, _
             ByVal hsz2 As IntPtr, ByVal hData As IntPtr, _
             ByVal dwData1 As IntPtr, ByVal dwData2 As IntPtr) As IntPtr
    ''' <summary>
    ''' Holding the delegate in a field keeps it reachable for as long as the instance lives. Native
    ''' code keeps calling the pointer DdeInitialize was given, and a collected delegate would leave
    ''' it dangling.
    ''' </summary>
    Private DCB As New DdeCallbackDelegate(AddressOf DDECallback)

    Private Delegate Function myRequestDelegate(ByVal item As String, ByVal format As Integer) As Byte()
#End Region


#Region "Public DDE Event"
    ''' <summary>
    ''' Raised from DDECallback with the item name and its decoded value, only while IsHot is True
    ''' and only when the item-plus-value text differs from the previous notification.
    ''' </summary>
    Friend Event Advise(ByVal Item As String, ByVal Value As String)
    ''' <summary>
    ''' Raised from DDECallback when DDEML reports XTYP_DISCONNECT.
    ''' </summary>
    Private Event Disconnected()
#End Region

#Region "DDENotifications"
#Region "Notification - Params"

    ''' <summary>
    ''' Service and Topic hold the names only after both string handles were created;
    ''' DDE_CreateStringHandles blanks them on any failure.
    ''' </summary>
    Dim Service As String
    Dim Topic As String
    ''' <summary>
    ''' Every DDE operation overwrites LastMsg with a status line, so it reflects only the most
    ''' recent step.
    ''' </summary>
    Dim LastMsg As String
    ''' <summary>
    ''' Zero means no DDEML instance. DDE_Init creates one only from zero, and DDE_Uninit resets it
    ''' to zero after a successful uninitialize.
    ''' </summary>
    Dim g_lInstID As Integer
    ''' <summary>
    ''' A zero conversation handle means not connected. DDE_Connect refuses to run unless it is
    ''' zero, and DDE_Disconnect sets it back to zero.
    ''' </summary>
    Dim g_hDDEConv As IntPtr
    ''' <summary>
    ''' String handles for the service and topic names. DDE_CreateStringHandles fills them and
    ''' DDE_FreeStringHandles releases and zeroes them.
    ''' </summary>
    Dim g_hService As IntPtr
    Dim g_hTopic As IntPtr
#End Region
#End Region

#Region "Constrauctor"
    ''' <summary>
    ''' The constructor's Service and Topic parameters shadow the fields of the same name; the
    ''' fields are set only inside DDE_CreateStringHandles. Both helpers catch their own exceptions,
    ''' so a failed init or connect leaves IsConnected False instead of throwing from New.
    ''' </summary>
    Public Sub New(ByVal Service As String, ByVal Topic As String)
        'Start DDE 
        If DDE_Init() Then
            ' Connect is attempted only when init succeeded; otherwise IsConnected keeps its False
            ' default.
            If Not DDE_Connect(Service, Topic) Then
                IsConnected = False
            End If
        End If
    End Sub
#End Region

#Region "Class Utilities"

    ''' <summary>
    ''' Uninitialize runs only after a successful disconnect. When the instance never connected,
    ''' it is uninitialized at once.
    ''' </summary>
    Public Sub Dispose()
        ' DDE_Uninit itself calls DDE_Disconnect when a conversation handle remains, so the Else
        ' branch still closes a stray conversation before uninitializing.
        If IsConnected Then
            If DDE_Disconnect() Then DDE_Uninit()
        Else
            DDE_Uninit()
        End If
    End Sub
#End Region

#Region "DDE Communication"
    ''' <summary>
    ''' Only the constructor and DDE_Connect write IsConnected; DDE_Disconnect zeroes the
    ''' conversation handle but leaves this flag as it was.
    ''' </summary>
    Public IsConnected As Boolean = False
    ''' <summary>
    ''' Changes only when DdeEnableCallback succeeds inside DDE_Pause or DDE_Resume.
    ''' </summary>
    Public IsPaused As Boolean = False

    ''' <summary>
    ''' Keys are items with an active advise loop, and every value is True. DDE_StartAdvise refuses
    ''' keys already present, and DDE_StopAdvise returns False for keys that are absent. The lookup
    ''' uses the default comparer, so item names are case-sensitive.
    ''' </summary>
    Dim Hot_Advise_Items As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Shared, so myRequest and the advise branch of DDECallback never read DDE data at the same
    ''' time in any two instances. Monitor locks are reentrant, so a callback on the thread that
    ''' already holds the lock enters at once.
    ''' </summary>
    Private Shared LockObj As Object = New Object

    ''' <summary>
    ''' Reads DdeGetLastError for this instance and turns the code into a readable line. It
    ''' overwrites LastMsg, so a status a caller set just before the call is replaced. Example: a
    ''' code of &amp;H400A (16394) yields "TranslateError() DMLERR_NO_CONV_ESTABLISHED".
    ''' </summary>
    Private Function ReturnLastError() As String
        Try
            Dim lLastErr As Long
            lLastErr = DdeGetLastError(g_lInstID)

            ' This raw-number text survives only for codes that none of the cases below match.
            LastMsg = "TranslateError() return=" & lLastErr & vbCr & vbLf

            Select Case lLastErr
                ' Zero means DDEML has no pending error for the instance.
                Case DMLERR_NO_ERROR
                    LastMsg = "TranslateError() DMLERR_NO_ERROR" & vbCr & vbLf

                Case DMLERR_ADVACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_ADVACKTIMEOUT" & vbCr & vbLf

                Case DMLERR_BUSY
                    LastMsg = "TranslateError() DMLERR_BUSY" & vbCr & vbLf

                Case DMLERR_DATAACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_DATAACKTIMEOUT" & vbCr & vbLf

                Case DMLERR_DLL_NOT_INITIALIZED
                    LastMsg = "TranslateError() DMLERR_NOT_INITIALIZED" & vbCr & vbLf

                Case DMLERR_DLL_USAGE
                    LastMsg = "TranslateError() DMLERR_USAGE" & vbCr & vbLf

                Case DMLERR_EXECACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_EXECACKTIMEOUT" & vbCr & vbLf

                Case DMLERR_INVALIDPARAMETER
                    LastMsg = "TranslateError() DMLERR_INVALIDPARAMETER" & vbCr & vbLf

                Case DMLERR_LOW_MEMORY
                    LastMsg = "TranslateError() DMLERR_LOW_MEMORY" & vbCr & vbLf

                Case DMLERR_MEMORY_ERROR
                    LastMsg = "TranslateError() DMLERR_MEMORY_ERROR" & vbCr & vbLf

                Case DMLERR_NOTPROCESSED
                    LastMsg = "TranslateError() DMLERR_NOTPROCESSED" & vbCr & vbLf

                Case DMLERR_NO_CONV_ESTABLISHED
                    LastMsg = "TranslateError() DMLERR_NO_CONV_ESTABLISHED" & vbCr & vbLf

                Case DMLERR_POKEACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_POKEACKTIMEOUT" & vbCr & vbLf

                Case DMLERR_POSTMSG_FAILED
                    LastMsg = "TranslateError() DMLERR_POSTMSG_FAILED" & vbCr & vbLf

                Case DMLERR_REENTRANCY
                    LastMsg = "TranslateError() DMLERR_REENTRANCY" & vbCr & vbLf

                Case DMLERR_SERVER_DIED
                    LastMsg = "TranslateError() DMLERR_SERVER_DIED" & vbCr & vbLf

                Case DMLERR_SYS_ERROR
                    LastMsg = "TranslateError() DMLERR_SYS_ERROR" & vbCr & vbLf

                Case DMLERR_UNADVACKTIMEOUT
                    LastMsg = "TranslateError() DMLERR_UNADVACKTIMEOUT" & vbCr & vbLf

                Case DMLERR_UNFOUND_QUEUE_ID
                    LastMsg = "TranslateError() DMLERR_UNFOUND_QUEUE_ID" & vbCr & vbLf

            End Select

            Return LastMsg

        Catch ee As Exception
            ' Logging failures here return an empty string, so callers that append the result
            ' still get text.
            Log_Control.Write2Log("iDDE ReturnLastError Err : " & ee.Message, True, True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Initializes only when no instance exists; an existing ID counts as success. DdeInitialize
    ''' writes the new instance ID through its ByRef argument and registers DCB as the callback. The
    ''' result is True on success or when already initialized, and False on a DDEML error or an
    ''' exception.
    ''' </summary>
    Private Function DDE_Init() As Boolean
        Try
            'Assume DDE is already initialized.
            If (g_lInstID = 0) Then
                'Initialize DDE
                If (DdeInitialize(g_lInstID, DCB, APPCMD_CLIENTONLY Or MF_SENDMSGS Or MF_POSTMSGS, 0) <> DMLERR_NO_ERROR) Then
                    'Failure....
                    LastMsg = "DDE_Init() initialize failure." & vbCr & vbLf
                    ' The text from ReturnLastError replaces the failure line just stored in
                    ' LastMsg.
                    Log_Control.Write2Log("DDE_Init ERR : " & ReturnLastError, True, True)
                    Return (False)
                Else
                    'Success....
                    LastMsg = "DDE_Init() initialize success." & vbCr & vbLf
                    Return (True)
                End If
            End If
            Return (True)

        Catch ee As Exception
            Log_Control.Write2Log("iDDE DDE_Init Err : " & ee.Message, True, True)
            Return (False)
        End Try
    End Function


    ''' <summary>
    ''' The order matters: close any conversation, uninitialize the instance, then zero the ID and
    ''' free the service and topic handles. The result is True when nothing was initialized or
    ''' uninitialize succeeded. In the Long return type, True comes back as -1 and the exception
    ''' path returns 0.
    ''' </summary>
    Private Function DDE_Uninit() As Long
        Try
            Dim success As Boolean
            'Close connection if any and de-initialize DDE
            If Not g_hDDEConv = Nothing Then
                DDE_Disconnect()
            End If

            success = True
            ' Success starts as True, so calling this on an instance that was never initialized
            ' reports success and does nothing.
            If (Not g_lInstID = 0) Then
                success = DdeUninitialize(g_lInstID)
                If success Then
                    ' Released only now: after a failed uninitialize DDEML still holds the callback.
                    DCB = Nothing
                    LastMsg = "DDE_Uninit() uninitialize success." & vbCr & vbLf
                    'Reinitialize globals.
                    g_lInstID = 0
                    ' String handles are released only on this success path; after a failed
                    ' uninitialize, g_hService and g_hTopic keep their values.
                    DDE_FreeStringHandles()
                Else
                    LastMsg = "DDE_Uninit() uninitialize failure." & vbCr & vbLf
                    Log_Control.Write2Log("DDE_Uninit ERR : " & ReturnLastError, True, True)
                End If
            End If

            Return (success)
        Catch ee As Exception
            Log_Control.Write2Log("iDDE DDE_Uninit Err : " & ee.Message, True, True)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Preconditions are an existing instance, no open conversation, and non-empty service and
    ''' topic names. Breaking any of them throws inside the Try, which is logged and turned into a
    ''' False result. On success, DdeConnect uses the default conversation context, since
    ''' IntPtr.Zero is passed for the context.
    ''' </summary>
    Private Function DDE_Connect(ByVal Service As String, ByVal Topic As String) As Boolean
        Try
            If g_lInstID = 0 Then
                Throw New InvalidCastException("The DDE Is Must Init Befure Connected")
            End If
            ' Prevents a second conversation from replacing the handle of the first, which would
            ' leave the first unreachable for DDE_Disconnect.
            If g_hDDEConv <> Nothing Then
                Throw New InvalidCastException("The DDE Is Already Connect")
            End If

            If Not Service = "" AndAlso Not Topic = "" Then
                ' DDE_CreateStringHandles rethrows when either handle is zero, so a bad name ends
                ' in the Catch below with a False result.
                DDE_CreateStringHandles(Service, Topic)
            Else
                Throw New InvalidCastException("Servise Or Topic isNot set")
            End If

            'Connect to application and topic.
            g_hDDEConv = DdeConnect(g_lInstID, g_hService, g_hTopic, IntPtr.Zero)

            'Success.
            If g_hDDEConv Then
                ' A nonzero handle from DdeConnect marks success. The string handles stay
                ' allocated either way until DDE_Uninit frees them.
                Me.IsConnected = True
                LastMsg = "DDE_Connect() connection success." & vbCr & vbLf
            Else
                Me.IsConnected = False
                LastMsg = "DDE_Connect() connection failure." & vbCr & vbLf
            End If

            ' Callers read this result, and the constructor relies on it to leave IsConnected
            ' False.
            Return Me.IsConnected

        Catch ee As Exception
            Log_Control.Write2Log("iDDE DDE_Connect Err : " & ee.Message, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With no open conversation, this returns True without any DDE call. After a successful
    ''' disconnect the handle is zeroed, so DDE_Connect may run again; on failure the handle is kept
    ''' and the error is logged. Hot_Advise_Items is not touched here.
    ''' </summary>
    Private Function DDE_Disconnect() As Boolean
        Try
            Dim success As Boolean
            'Close the connection.

            success = True
            If g_hDDEConv Then
                success = DdeDisconnect(g_hDDEConv)
                If success Then
                    LastMsg = "DDE_Disconnect() disconnect success." & vbCr & vbLf
                    g_hDDEConv = IntPtr.Zero
                Else
                    LastMsg = "DDE_Disconnect() disconnect failure." & vbCr & vbLf
                    Log_Control.Write2Log("DDE_Disconnect ERR : " & ReturnLastError, True, True)
                End If

            End If

            Return (success)

        Catch ee As Exception
            Log_Control.Write2Log("iDDE DDE_Disconnect Err : " & ee.Message, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requests the item as CF_TEXT, decodes the bytes with code page 1255, trims surrounding
    ''' whitespace and removes every CR-LF pair. Example: a payload decoding to " 12.5" &amp; vbCrLf
    ''' becomes "12.5". An empty reply gives "". Exceptions rethrown by myRequest are logged here
    ''' and also give "".
    ''' </summary>
    Friend Function DDE_Request(ByVal item As String) As String
        Try
            Return System.Text.Encoding.GetEncoding(1255) _
                .GetString(myRequest(item, CF_TEXT)).Trim.Replace(Environment.NewLine, "")
        Catch ee As Exception
            Log_Control.Write2Log("iDDE myRequest1 Err : " & ee.Message, True, True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Performs a synchronous XTYP_REQUEST under the shared lock, waiting up to TimeOutGetData
    ''' milliseconds. It returns the raw bytes, or an empty array when the server sends no data. The
    ''' item string handle is freed right after the transaction, and the data handle after it is
    ''' copied. Exceptions are logged and rethrown to DDE_Request.
    ''' </summary>
    Private Function myRequest(ByVal item As String, ByVal format As Integer) As Byte()

        Dim lRes As Integer = 0
        Dim Data() As Byte = {}
        Dim lDataHD As IntPtr = Nothing
        Dim hItem As IntPtr

        SyncLock LockObj
            Try
                'Convert the item name to a handle.
                hItem = DdeCreateStringHandle(g_lInstID, item, CP_WINANSI)
                ' Request data from the server for the item, on the given
                ' channel, requesting it in the given format.  Hold on to
                ' the returned handle.
                'Request data from the host.
                lDataHD = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, hItem, format, XTYP_REQUEST, TimeOutGetData, lRes)

                DdeFreeStringHandle(g_lInstID, hItem)
                'Return Nothing if no data.
                If lDataHD = Nothing Then
                    ' The empty array is returned before any DdeGetData call, since there is no
                    ' handle to read from.
                    Return Data
                End If
            Catch ee As Exception
                Log_Control.Write2Log("iDDE myRequest1 Err : " & ee.Message, True, True)
                Throw ee
            End Try

            Dim lResult As Integer

            Try
                'Get the actual string.
                lResult = DdeGetData(lDataHD, Nothing, 0, 0)
                ' DdeGetData called with no buffer and size 0 returns the byte count. Example: a
                ' 6-byte reply gives indexes 0 to 5. A size of 0 makes the bounds 0 To -1, an
                ' empty array.
                ReDim Data(0 To lResult - 1)
                ' The second pass copies the data into the buffer sized by the first pass.
                lResult = DdeGetData(lDataHD, Data, Data.Length, 0)
                ' The reply handle of a synchronous client transaction belongs to the caller, so
                ' it is freed once its bytes are copied.
                DdeFreeDataHandle(lDataHD)
                'Free the DDE data handle.

                Return Data
            Catch ee As Exception
                Log_Control.Write2Log("iDDE myRequest2 Err : " & ee.Message, True, True)
                Throw ee
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Both handles use CP_WINANSI. If either comes back zero, Service and Topic are blanked and
    ''' the exception is rethrown after logging, so callers treat it as a failed connect. A handle
    ''' created before the failing one stays in its field until DDE_FreeStringHandles.
    ''' </summary>
    Private Sub DDE_CreateStringHandles(ByRef sTheService As String, ByRef sTheTopic As String)
        Try

            'Create string handles for server and topic.
            g_hService = DdeCreateStringHandle(g_lInstID, sTheService, CP_WINANSI)
            g_hTopic = DdeCreateStringHandle(g_lInstID, sTheTopic, CP_WINANSI)

            If ((g_hService = Nothing) OrElse (g_hTopic = Nothing)) Then
                Service = ""
                Topic = ""
                Throw New Exception("Service or Topic Can't Set properly")
            End If

            Service = sTheService
            Topic = sTheTopic
        Catch ee As Exception
            Log_Control.Write2Log("iDDE DDE_CreateStringHandles Err : " & ee.Message, True, True)
            Service = ""
            Topic = ""
            Throw ee
        End Try
    End Sub

    ''' <summary>
    ''' Frees each nonzero handle and then zeroes both fields, so a second call finds nothing to
    ''' free. DDE_Uninit calls it only after DdeUninitialize succeeds.
    ''' </summary>
    Private Sub DDE_FreeStringHandles()
        Try
            If g_hService <> Nothing Then
                DdeFreeStringHandle(g_lInstID, g_hService)
            End If
            If g_hTopic <> Nothing Then
                DdeFreeStringHandle(g_lInstID, g_hTopic)
            End If
            g_hService = Nothing
            g_hTopic = Nothing
        Catch ee As Exception
            Log_Control.Write2Log("iDDE DDE_FreeStringHandles Err : " & ee.Message, True, True)
            Throw ee
        End Try
    End Sub

    ''' <summary>
    ''' Opens a hot link for the item with a synchronous XTYP_ADVSTART in CF_TEXT, waiting up to
    ''' TimeOutAdvice milliseconds. A duplicate item, a failed string handle or an exception is
    ''' logged and gives False. With no open conversation the data handle stays zero, so the result
    ''' is False. A nonzero transaction result records the item in Hot_Advise_Items and returns
    ''' True.
    ''' </summary>
    Friend Function DDE_StartAdvise(ByVal Item As String, Optional OnlyRead As Boolean = False) As Boolean

        Dim DataHnd As IntPtr
        Dim hItem As IntPtr
        Dim lRes As Integer

        Try

            If Hot_Advise_Items.ContainsKey(Item) Then
                Throw New Exception("This Items Is Already Advise")
            End If

            hItem = DdeCreateStringHandle(g_lInstID, Item, CP_WINANSI)

            If hItem = Nothing Then
                Throw New Exception("DDE_StartAdvise Holder_Item Failed")
            End If

            If g_hDDEConv Then

                DataHnd = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, hItem, CF_TEXT, XTYP_ADVSTART, TimeOutAdvice, lRes)

                'Success.
                If DataHnd Then
                    LastMsg = "DDE_StartAdvise() advise start success." & vbCr & vbLf
                    ' Items are recorded only after the server accepted the link, so
                    ' DDE_StopAdvise later skips items that never started.
                    Hot_Advise_Items.Add(Item, True)
                Else
                    LastMsg = "DDE_StartAdvise() advise start failure." & vbCr & vbLf
                End If
            End If
            ' The item handle is needed only for the transaction and is freed on this path whether
            ' or not the link started.
            If hItem <> Nothing Then DdeFreeStringHandle(g_lInstID, hItem)
            Return DataHnd
        Catch ee As Exception
            Log_Control.Write2Log("iDDE DDE_StartAdvise Exp : " & ee.Message & " Item : " & Item, True, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts failed stop attempts. An item-handle failure adds one before the Catch, and the Catch
    ''' adds one more while the count is below 20. When a failure finds the count at exactly 20,
    ''' TimeOutAdvice drops to 2 and the count is pinned at 21, so the drop happens only once.
    ''' Example: twenty failed XTYP_ADVSTOP transactions bring it to 20, and the twenty-first sets
    ''' the timeout.
    ''' </summary>
    Dim StopAdviseErrorCount As Integer = 0
    ''' <summary>
    ''' Returns False without any DDE call for items not in Hot_Advise_Items. A successful
    ''' XTYP_ADVSTOP removes the item. A failed one throws with ReturnLastError's text, which the
    ''' Catch handles without logging: it frees the item handle, updates StopAdviseErrorCount and
    ''' returns False. With no open conversation the item stays recorded and the result is False.
    ''' </summary>
    Friend Function DDE_StopAdvise(ByVal Item As String) As Boolean

        Dim DataHnd As IntPtr
        Dim hItem As IntPtr
        Dim lRes As Integer

        Try

            If Not Hot_Advise_Items.ContainsKey(Item) Then
                Return False
            End If

            hItem = DdeCreateStringHandle(g_lInstID, Item, CP_WINANSI)
            If hItem = Nothing Then
                StopAdviseErrorCount += 1
                Throw New Exception("DDE_StopAdvise Holder_Item Failed")
            End If
            If g_hDDEConv Then
                DataHnd = DdeClientTransaction(IntPtr.Zero, 0, g_hDDEConv, hItem, CF_TEXT, XTYP_ADVSTOP, TimeOutAdvice, lRes)
                If DataHnd Then
                    Hot_Advise_Items.Remove(Item)
                    LastMsg = "DDE_StopAdvise() advise stop success." & vbCr & vbLf
                Else
                    LastMsg = "DDE_StopAdvise() advise stop failure." & vbCr & vbLf
                    ' Throwing here sends control to the Catch, which frees the item handle and
                    ' counts the failure.
                    Throw New Exception(ReturnLastError)
                End If
            End If
            If hItem <> Nothing Then DdeFreeStringHandle(g_lInstID, hItem)

            Return DataHnd
        Catch ee As Exception
            If hItem <> Nothing Then DdeFreeStringHandle(g_lInstID, hItem)
            If StopAdviseErrorCount = 20 Then
                ' The new timeout is shared through the property, so later XTYP_ADVSTART
                ' transactions also wait only 2 milliseconds.
                TimeOutAdvice = 2
                StopAdviseErrorCount = 21
            ElseIf StopAdviseErrorCount < 20 Then
                StopAdviseErrorCount += 1
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keys are copied into an array first because DDE_StopAdvise removes entries, and enumerating
    ''' the live Keys collection while it changes would throw. With no entries the array is sized -1
    ''' + 1 = 0 and the loop does not run. The result is True whatever the individual stops
    ''' returned.
    ''' </summary>
    Friend Function DDE_StopAllAdvises() As Boolean
        Dim Keys_Array(Hot_Advise_Items.Keys.Count - 1) As String
        Dim ToRemove As String
        Hot_Advise_Items.Keys.CopyTo(Keys_Array, 0)

        For Each ToRemove In Keys_Array
            DDE_StopAdvise(ToRemove)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Disables DDEML callbacks for the current conversation, so advise data is held back from
    ''' DDECallback. A missing instance or conversation throws; unlike most members, the exception
    ''' is logged and rethrown to the caller. IsPaused changes only when DdeEnableCallback reports
    ''' success.
    ''' </summary>
    Friend Function DDE_Pause() As Boolean
        Dim success As Boolean
        Try
            If g_lInstID = 0 Then
                Throw New InvalidCastException("The DDE Is Must Init Befure Get Status Pause")
            End If
            If g_hDDEConv = Nothing Then
                Throw New InvalidCastException("The DDE Is Must Connect Befure Get Status Pause")
            End If
            success = DdeEnableCallback(g_lInstID, g_hDDEConv, EC_DISABLE)
            If success = True Then Me.IsPaused = True
            Return success
        Catch ee As Exception
            Log_Control.Write2Log("iDDE DDE_Pause ERR : " & ee.Message, True, True)
            Throw ee
        End Try
    End Function

    ''' <summary>
    ''' Mirrors DDE_Pause with EC_ENABLEALL. The same preconditions apply, errors are logged and
    ''' rethrown, and IsPaused clears only on success.
    ''' </summary>
    Friend Function DDE_Resume() As Boolean
        Dim success As Boolean
        Try
            If g_lInstID = 0 Then
                Throw New InvalidCastException("The DDE Is Must Init Befure Get Status Resume")
            End If
            If g_hDDEConv = Nothing Then
                Throw New InvalidCastException("The DDE Is Must Connect Befure Get Status Resume")
            End If

            success = DdeEnableCallback(g_lInstID, g_hDDEConv, EC_ENABLEALL)
            If success Then Me.IsPaused = False
            Return success
        Catch ee As Exception
            Log_Control.Write2Log("iDDE DDE_Resume ERR : " & ee.Message, True, True)
            Throw ee
        End Try
    End Function

    ''' <summary>
    ''' DDEML calls this for every transaction on the instance. Only advise data, advise stop and
    ''' disconnect do any work, and every other type returns zero.
    ''' </summary>
    Private Function DDECallback(ByVal uType As Integer, _
                                 ByVal uFmt As Integer, _
                                 ByVal hConv As IntPtr, _
                                 ByVal hsz1 As IntPtr, _
                                 ByVal hsz2 As IntPtr, _
                                 ByVal hData As IntPtr, _
                                 ByVal dwData1 As IntPtr, _
                                 ByVal dwData2 As IntPtr) As IntPtr

        Try
            Select Case uType
                Case XTYP_ADVDATA
                    Dim Data As Byte()
                    ' With IsHot False, advise data is not read and the function reaches the zero
                    ' return after the Select.
                    If Me.IsHot Then
                        SyncLock LockObj

                            Try
                                Dim Sb As New System.Text.StringBuilder(255)
                                ' The item name is read from hsz2 into a buffer of 255 characters;
                                ' the StringBuilder capacity is passed as the maximum length.
                                Dim lResult As Integer = DdeQueryString(g_lInstID, hsz2, Sb, Sb.Capacity, CP_WINANSI)
                                Dim Item = Sb.ToString

                                'Get Value
                                '-------------------------
                                ' Get the data length.
                                lResult = DdeGetData(hData, Nothing, 0, 0)
                                ' Make room for the data.
                                ReDim Data(0 To lResult - 1)
                                ' Get the actual data.
                                lResult = DdeGetData(hData, Data, Data.Length, 0)

                                'check item value
                                Dim ItemValue = System.Text.Encoding.GetEncoding(1255).GetString(Data)
                                Data = Nothing

                                ' LastDDECallItem holds only the latest notification across all
                                ' items, so suppression catches only back-to-back repeats.
                                ' Example: A=1, B=2, A=1 raises three events, while A=1 twice in a
                                ' row raises one.
                                If Not LastDDECallItem = Item & ItemValue Then
                                    LastDDECallItem = Item & ItemValue
                                    RaiseEvent Advise(Item, ItemValue)
                                End If

                            Catch ee As Exception
                                Log_Control.Write2Log("DDECallback XTYP_ADVDATA Err : " & ee.Message & " | Place : " & ee.StackTrace, True, True)
                            End Try
                        End SyncLock
                        ' DDE_FACK is returned after the lock is released, even when the inner
                        ' Catch logged an error.
                        Return New IntPtr(DDE_FACK)
                    End If
                ' VB Select Case has no fall-through: each empty Case only ends the matching and
                ' leads to the zero return below.
                Case XTYP_ADVSTART
                Case XTYP_ADVSTOP
                    ' Application.DoEvents pumps the Windows Forms message queue while DDEML is
                    ' inside this callback.
                    Application.DoEvents()
                Case XTYP_CONNECT
                Case XTYP_CONNECT_CONFIRM
                Case XTYP_DISCONNECT
                    ' Raised on every XTYP_DISCONNECT; the conversation handle and IsConnected are
                    ' left unchanged here.
                    RaiseEvent Disconnected()
                Case XTYP_ERROR
                Case XTYP_EXECUTE
                Case XTYP_MASK
                Case XTYP_MONITOR
                Case XTYP_POKE
                Case XTYP_REGISTER
                Case XTYP_REQUEST
                Case XTYP_SHIFT
                Case XTYP_UNREGISTER
                Case XTYP_WILDCONNECT
                Case XTYP_XACT_COMPLETE

            End Select

            ' Advise data taken while hot answers DDE_FACK above; every other type answers zero. The
            ' exception path falls out of the function with its default value, which is also
            ' IntPtr.Zero.
            Return IntPtr.Zero

        Catch ee As Exception
            Log_Control.Write2Log("iDde DDECallback Err : " & ee.Message, True, True)
        End Try
    End Function

#Region "Win32 Structures"
    ''' <summary>
    ''' Fields are declared as VB Long, which is 64 bits in .NET. CONVCONTEXT nests
    ''' SECURITY_QUALITY_OF_SERVICE by value.
    ''' </summary>
    Private Structure CONVCONTEXT
        Dim cb As Long
        Dim wFlags As Long
        Dim wCountryID As Long
        Dim iCodePage As Long
        Dim dwLangID As Long
        Dim dwSecurity As Long
        Dim qos As SECURITY_QUALITY_OF_SERVICE
    End Structure

    Private Structure SECURITY_QUALITY_OF_SERVICE
        Dim Length As Long
        Dim Impersonationlevel As Long
        Dim ContextTrackingMode As Long
        Dim EffectiveOnly As Long
    End Structure

    ''' <summary>
    ''' As with CONVCONTEXT, every scalar field here is a 64-bit Long, and ConvCtxt embeds a full
    ''' CONVCONTEXT.
    ''' </summary>
    Private Structure CONVINFO
        Dim cb As Long
        Dim hUser As Long
        Dim hConvPartner As Long
        Dim hszSvcPartner As Long
        Dim hszServiceReq As Long
        Dim hszTopic As Long
        Dim hszItem As Long
        Dim wFmt As Long
        Dim wType As Long
        Dim wStatus As Long
        Dim wConvst As Long
        Dim wLastError As Long
        Dim hConvList As Long
        Dim ConvCtxt As CONVCONTEXT
        Dim hwnd As Long
        Dim hwndPartner As Long
    End Structure
#End Region

#Region "Win32 API Declarations"
    'win32 dde api declartations
    <Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetCurrentThreadId")> _
    Private Shared Function GetCurrentThreadId() As Int32
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeAbandonTransaction")> _
    Private Shared Function DdeAbandonTransaction(ByVal idInst As Integer, ByVal hConv As IntPtr, ByVal idTransaction As Integer) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeAccessData")> _
    Private Shared Function DdeAccessData(ByVal hData As IntPtr, ByRef pcbDataSize As Integer) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeAddData")> _
    Private Shared Function DdeAddData(ByVal hData As IntPtr, ByVal pSrc As Byte(), ByVal cb As Integer, ByVal cbOff As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' This overload takes the data pointer as IntPtr, which lets request and advise transactions
    ''' pass IntPtr.Zero with a length of 0.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeClientTransaction")> _
    Private Shared Function DdeClientTransaction(ByVal pData As IntPtr, ByVal cbData As Integer, ByVal hConv As IntPtr, ByVal hszItem As IntPtr, ByVal wFmt As Integer, ByVal wType As Integer, ByVal dwTimeout As Integer, ByRef pdwResult As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Same entry point as the overload above, with the data passed as a byte array marshaled as a
    ''' pointer to its first element.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeClientTransaction")> _
    Private Shared Function DdeClientTransaction(ByVal pData() As Byte, ByVal cbData As Integer, ByVal hConv As IntPtr, ByVal hszItem As IntPtr, ByVal wFmt As Integer, ByVal wType As Integer, ByVal dwTimeout As Integer, ByRef pdwResult As Integer) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeCmpStringHandles")> _
    Private Shared Function DdeCmpStringHandles(ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeConnect")> _
    Private Shared Function DdeConnect(ByVal idInst As Integer, ByVal hszService As IntPtr, ByVal hszTopic As IntPtr, ByVal pCC As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeConnectList")> _
    Private Shared Function DdeConnectList(ByVal idInst As Integer, ByVal hszService As IntPtr, ByVal hszTopic As IntPtr, ByVal hConvList As IntPtr, ByVal pCC As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeCreateDataHandle")> _
    Private Shared Function DdeCreateDataHandle(ByVal idInst As Integer, ByVal pSrc As Byte(), ByVal cb As Integer, ByVal cbOff As Integer, ByVal hszItem As IntPtr, ByVal wFmt As Integer, ByVal afCmd As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' CharSet Ansi marshals the .NET string as ANSI text, matching the CP_WINANSI code page every
    ''' caller passes.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeCreateStringHandle")> _
    Private Shared Function DdeCreateStringHandle(ByVal idInst As Integer, ByVal psz As String, ByVal iCodePage As Integer) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeDisconnect")> _
    Private Shared Function DdeDisconnect(ByVal hConv As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeDisconnectList")> _
    Private Shared Function DdeDisconnectList(ByVal hConvList As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeEnableCallback")> _
    Private Shared Function DdeEnableCallback(ByVal idInst As Integer, ByVal hConv As IntPtr, ByVal wCmd As Integer) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeFreeDataHandle")> _
    Private Shared Function DdeFreeDataHandle(ByVal hData As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeFreeStringHandle")> _
    Private Shared Function DdeFreeStringHandle(ByVal idInst As Integer, ByVal hsz As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The byte array is marshaled with Out, so bytes written by DDEML are copied back into it.
    ''' Passing Nothing with cbMax 0 returns the required size, which is what the two-pass reads in
    ''' myRequest and DDECallback use.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Unicode, EntryPoint:="DdeGetData")> _
    Private Shared Function DdeGetData(ByVal hData As IntPtr, <Runtime.InteropServices.Out()> ByVal pDst() As Byte, ByVal cbMax As Integer, ByVal cbOff As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeGetLastError")> _
    Private Shared Function DdeGetLastError(ByVal idInst As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeImpersonateClient")> _
    Private Shared Function DdeImpersonateClient(ByVal hConv As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' pidInst is ByRef, so DdeInitialize writes the new instance ID into g_lInstID. DDE_Init calls
    ''' it only while that ID is zero. The delegate is marshaled to a native function pointer.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeInitialize")> _
    Private Shared Function DdeInitialize(ByRef pidInst As Integer, ByVal pfnCallback As DdeCallbackDelegate, ByVal afCmd As Integer, ByVal ulRes As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeKeepStringHandle")> _
    Private Shared Function DdeKeepStringHandle(ByVal idInst As Integer, ByVal hsz As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeNameService")> _
    Private Shared Function DdeNameService(ByVal idInst As Integer, ByVal hsz1 As IntPtr, ByVal hsz2 As IntPtr, ByVal afCmd As Integer) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdePostAdvise")> _
    Private Shared Function DdePostAdvise(ByVal idInst As Integer, ByVal hszTopic As IntPtr, ByVal hszItem As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeQueryConvInfo")> _
    Private Shared Function DdeQueryConvInfo(ByVal hConv As IntPtr, ByVal idTransaction As Integer, ByVal pConvInfo As IntPtr) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeQueryNextServer")> _
    Private Shared Function DdeQueryNextServer(ByVal hConvList As IntPtr, ByVal hConvPrev As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Fills the StringBuilder with at most cchMax characters of the handle's text, using the given
    ''' code page.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeQueryString")> _
    Private Shared Function DdeQueryString(ByVal idInst As Int32, ByVal hsz As IntPtr, ByVal psz As System.Text.StringBuilder, ByVal cchMax As Int32, ByVal iCodePage As Int32) As Int32
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeReconnect")> _
    Private Shared Function DdeReconnect(ByVal hConv As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeSetUserHandle")> _
    Private Shared Function DdeSetUserHandle(ByVal hConv As IntPtr, ByVal id As Integer, ByVal hUser As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeUnaccessData")> _
    Private Shared Function DdeUnaccessData(ByVal hData As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' DDE_Uninit calls this only when g_lInstID is nonzero, and zeroes that ID only when it
    ''' returns True.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", _
        CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="DdeUninitialize")> _
    Private Shared Function DdeUninitialize(ByVal idInst As Integer) As Boolean
    End Function


#End Region
#End Region

#Region "Timeout for DDE"
    ''' <summary>
    ''' Timeout in milliseconds for XTYP_ADVSTART and XTYP_ADVSTOP. DDE_StopAdvise may lower it to 2
    ''' after repeated stop failures.
    ''' </summary>
    Public Property TimeOutAdvice As Integer = 500
    ''' <summary>
    ''' Timeout in milliseconds for the synchronous XTYP_REQUEST in myRequest.
    ''' </summary>
    Public Property TimeOutGetData As Integer = 10000
    ''' <summary>
    ''' Gates the advise branch of DDECallback. While False, incoming advise data is answered with
    ''' zero and no Advise event is raised.
    ''' </summary>
    Public Property IsHot As Boolean = False
    ''' <summary>
    ''' Holds the item name followed by its value from the last raised Advise event. It starts
    ''' empty, so the first notification always passes the repeat check.
    ''' </summary>
    Private LastDDECallItem As String = ""
#End Region

#End Region
End Class
