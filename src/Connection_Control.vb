' Streams DDE market data into numbered text output files. A cold DDE_Control serves one-off
' requests, and unless OnlySnapshot is set a second, hot instance carries advises. StartConnection
' runs init, RunSnapShot and StartHotConnection in that order, each only after the previous step
' succeeds, and ConnectionStatusChanged reports each stage. The snapshot reloads the item and
' field lists from CSV files under TempDir, requests every item through the cold link and writes
' one line per item. Later advises reuse the same line builders and the same writer, which rolls
' over to a new file every 9,999 lines.
Imports System.Threading

Public Class Connection_Control
    Dim WithEvents Hot_DDE As DDE_Control
    Dim WithEvents Cold_DDE As DDE_Control
    Dim iConnectionType As ConnectType = Nothing
    ''' <summary>
    ''' Maps each item key from BondList.csv to the section it was listed under. RunSnapShot,
    ''' StartHotConnection and the advise handler all iterate or look up this map, so GetBondsList
    ''' must have filled it first.
    ''' </summary>
    Dim BondsListDic As New Dictionary(Of String, ConnectDataType)
    ''' <summary>
    ''' Field names from DdeFields.csv, kept in file order. That order fixes the column order of
    ''' every bond line built by GetColdDataLine.
    ''' </summary>
    Dim FieldsList As New List(Of String)
    ''' <summary>
    ''' The {0} placeholder is replaced by FileIndex, giving DdeOutPut0.txt, then DdeOutPut1.txt and
    ''' so on. TempDir is read when the instance is constructed, so the shared value must be set
    ''' before New is called.
    ''' </summary>
    Dim OutPutFileName As String = TempDir & "quavitor/DdeOutPut{0}.txt"
    Dim CloseConnectionFileName As String = TempDir & "quavitor/haltrans.txt"
    Dim fs As IO.FileStream
    Dim sr As IO.StreamReader
    Dim NeededUpdateList As New List(Of String)
    Dim TrdupdateData As New Thread(AddressOf CheckUpdates)
    Friend Event ConnectionStatusChanged(ByVal Status As ConnectStatus)
    ''' <summary>
    ''' Number prefixed to the next line written; it restarts at 1 in each new output file.
    ''' </summary>
    Dim LineIndex As Integer = 1
    Dim FileIndex As Integer = 0
    Dim wf As IO.StreamWriter = Nothing
    Dim Dde_Topic As String
    Dim Dde_Service As String
    Dim RunExit As Boolean = False
    Friend OnlySnapshot As Boolean = False
    ''' <summary>
    ''' iGetgoodData and iGetBadData are lifetime totals. iGoodDataChecked and iBadDataChecked track
    ''' recent runs, so GetBondLineData can detect a long stretch of bad lines.
    ''' </summary>
    Dim iGetgoodData As Integer = 0
    Dim iGetBadData As Integer = 0
    Dim iBadDataChecked As Integer = 0
    Dim iGoodDataChecked As Integer = 0
    Public Shared TempDir As String = ""

    Public ReadOnly Property GetgoodData() As Integer
        Get
            Return iGetgoodData
        End Get
    End Property
    Public ReadOnly Property GetBadData() As Integer
        Get
            Return iGetBadData
        End Get
    End Property

    Public Enum ConnectDataType
        Bond = 1
        Convs = 2
        FxRates = 3
        DollarFuture = 4
        ETF = 5
    End Enum
    Public Enum ConnectType
        Auto = 0
        Bizportal = 1
        Terminal = 2
        Megama = 3
        Tiker = 4
        TradeOne = 5
    End Enum
    Public Enum ConnectStatus
        Init = 0
        connecting = 1
        connected = 2
        RunSnapShot = 3
        closeing = 4
        disconnected = 5
        errInit = 6
        errHotAdvisesConn = 7
        errSnapShot = 8
        errConn = 9
    End Enum
    ''' <summary>
    ''' Chooses the DDE service and topic from the connection type; both are passed unchanged to
    ''' every DDE_Control created in init. Auto sets both to empty strings, and any unlisted value
    ''' leaves them unset.
    ''' </summary>
    Public Sub New(ByVal ConnectType As ConnectType)
        Select Case ConnectType
            Case Connection_Control.ConnectType.Bizportal
                Dde_Service = "STAR32"
                Dde_Topic = "DDE"
            Case Connection_Control.ConnectType.Terminal
                Dde_Service = "STAR32"
                Dde_Topic = "DDE"
            Case Connection_Control.ConnectType.Megama
                Dde_Service = "Megama"
                Dde_Topic = "tbl"
            Case Connection_Control.ConnectType.Tiker
                Dde_Service = "Mivzak"
                Dde_Topic = "onl"
            Case Connection_Control.ConnectType.TradeOne
                Dde_Service = "tradeone"
                Dde_Topic = "cds"
            Case Connection_Control.ConnectType.Auto
                Dde_Service = ""
                Dde_Topic = ""
            Case Else
        End Select
        iConnectionType = ConnectType
    End Sub
    ''' <summary>
    ''' Only the cold link decides the return value. If the hot link fails to connect, init raises
    ''' errInit and writes a -99 line, but still raises connecting and returns True.
    ''' StartHotConnection then returns False at its IsConnected check. Passing True to write2File
    ''' flushes the error line to disk at once.
    ''' </summary>
    Public Function init() As Boolean
        Try
            ClearCurrectOutPutFile()
            Try
                RaiseEvent ConnectionStatusChanged(ConnectStatus.Init)
                Cold_DDE = New DDE_Control(Dde_Service, Dde_Topic)
                If Cold_DDE.IsConnected = True Then
                    If OnlySnapshot = False Then
                        Hot_DDE = New DDE_Control(Dde_Service, Dde_Topic)
                        If Hot_DDE.IsConnected = True Then
                            Hot_DDE.IsHot = True
                        Else
                            RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                            write2File("-99,Cannaot Init3", True)
                        End If
                    End If
                    RaiseEvent ConnectionStatusChanged(ConnectStatus.connecting)
                    Return True
                Else
                    RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                    write2File("-99,Cannaot Init2", True)
                    Return False
                End If
            Catch ex As Exception
                RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
                write2File("-99,Cannaot Init1", True)
                Log_Control.Write2Log("Connection_Control init New DDE_Control ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
                Return False
            End Try
        Catch ex As Exception
            Log_Control.Write2Log("Connection_Control init ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
            RaiseEvent ConnectionStatusChanged(ConnectStatus.errInit)
            write2File("-99,Cannaot Init2")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Starts an advise on the hot link for every listed key and returns False when the hot link
    ''' isn't connected. StartConnection calls it only when OnlySnapshot is False, so Hot_DDE has
    ''' been created by then.
    ''' </summary>
    Public Function StartHotConnection() As Boolean
        Try
            If Hot_DDE.IsConnected = True Then
                Dim FailuresInARow As Integer = 0
                For Each Key In BondsListDic.Keys
                    ' FailuresInARow counts consecutive failures, and any success resets it. The
                    ' 16th failure in a row aborts.
                    If Hot_DDE.DDE_StartAdvise(Key, False) Then FailuresInARow = 0 Else FailuresInARow += 1
                    If FailuresInARow > 15 Then
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.errHotAdvisesConn)
                        write2File("-99,Bad Too Much Start Advise", True)
                        Return False
                    End If
                Next
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Log_Control.Write2Log("Connection_Control StartHotConnection ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' RunExit is set first so that advise callbacks arriving during shutdown return immediately.
    ''' The message queue is then pumped 50 times before the closing status is raised. With
    ''' CloseAdvises False, as RunSnapShot passes on failure, the hot link's advises stay open and
    ''' it is not disposed.
    ''' </summary>
    Public Sub close(Optional ByVal CloseAdvises As Boolean = True)
        RunExit = True
        If Hot_DDE IsNot Nothing Then
            Hot_DDE.IsHot = False
            If Not fs Is Nothing Then fs.Close()
            If Not sr Is Nothing Then sr.Close()
            For l = 1 To 50
                Application.DoEvents()
            Next
            RaiseEvent ConnectionStatusChanged(ConnectStatus.closeing)
            If CloseAdvises Then
                Hot_DDE.DDE_StopAllAdvises()
                Hot_DDE.Dispose()
            End If
        End If
        ' Closed with or without a hot connection (OnlySnapshot, or a failed init).
        If Not wf Is Nothing Then wf.Close()
        If Cold_DDE IsNot Nothing Then
            Cold_DDE.Dispose()
        End If
        RaiseEvent ConnectionStatusChanged(ConnectStatus.disconnected)
    End Sub
    ''' <summary>
    ''' Reads BondList.csv line by line: a header line switches the current type, and every other
    ''' line becomes a key tagged with the type in force. Lines before any header count as Bond. A
    ''' repeated key keeps its first type, so "--FxRates--", "X", "--Bonds--", "X" leaves X as
    ''' FxRates. FileShare.ReadWrite allows the file to be opened while another process holds it for
    ''' writing.
    ''' </summary>
    Public Function GetBondsList()
        Dim FileName As String = TempDir & "quavitor/BondList.csv"
        fs = New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        sr = New IO.StreamReader(fs)
        Dim Line As String
        BondsListDic.Clear()
        Dim StType As ConnectDataType
        StType = ConnectDataType.Bond
        Line = sr.ReadLine()
        Do While Not Line Is Nothing
            Select Case Line
                Case "--Bonds--"
                    StType = ConnectDataType.Bond
                Case "--Convs--"
                    StType = ConnectDataType.Convs
                Case "--FxRates--"
                    StType = ConnectDataType.FxRates
                Case "--DollarFuture--"
                    StType = ConnectDataType.DollarFuture
                Case "--ETF--"
                    StType = ConnectDataType.ETF
                Case Else
                    If Not BondsListDic.ContainsKey(Line) Then BondsListDic.Add(Line, StType)
            End Select
            Line = sr.ReadLine
        Loop
        sr.Close()
        fs.Close()
        sr.Dispose()
        fs.Dispose()
        Return True
    End Function
    ''' <summary>
    ''' Reloads both lists on each run, replacing any earlier map. Bond keys go through
    ''' GetBondLineData, whose "Error" means over 100 bad lines; in that case the connection is
    ''' closed without stopping advises and False is returned. The closing "99,Finish SnapShot" line
    ''' marks the snapshot's end in the output file.
    ''' </summary>
    Public Function RunSnapShot() As Boolean
        Try
            GetBondsList()
            GetBondFieldsList()
            RaiseEvent ConnectionStatusChanged(ConnectStatus.RunSnapShot)
            For Each key In BondsListDic.Keys
                Select Case BondsListDic(key)
                    Case ConnectDataType.Bond
                        Dim Data As String = GetBondLineData(key)
                        If Data = "Error" Then
                            close(False)
                            RaiseEvent ConnectionStatusChanged(ConnectStatus.errSnapShot)
                            Return False
                        Else
                            write2File(Data)
                        End If
                    Case ConnectDataType.Convs, ConnectDataType.DollarFuture, ConnectDataType.ETF, ConnectDataType.FxRates
                        Dim Data As String = ""
                        ' For these two connection types, each request is wrapped in a start and
                        ' stop of an advise on the cold link; the other types use a plain request.
                        If iConnectionType = ConnectType.Bizportal OrElse iConnectionType = ConnectType.Terminal Then
                            If Cold_DDE.DDE_StartAdvise(key, True) Then
                                Data = Cold_DDE.DDE_Request(key)
                                Cold_DDE.DDE_StopAdvise(key)
                            Else
                                Data = "ERROR"
                            End If
                        Else
                            Data = Cold_DDE.DDE_Request(key)
                        End If
                        If Data = "ERROR" Then
                        End If
                        ' The enum concatenates as its number, so an FxRates item K with value V
                        ' is written as "3,K,V".
                        write2File(BondsListDic(key) & "," & key & "," & Data)
                End Select
            Next
            write2File("99,Finish SnapShot", True)
            Return True
        Catch ex As Exception
            RaiseEvent ConnectionStatusChanged(ConnectStatus.errSnapShot)
            write2File("-99,Cannaot RunSnapShot", True)
            Log_Control.Write2Log("Connection_Control RunSnapShot ERR :  " & ex.Message & " Place : " & ex.StackTrace, True, True)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The connected status is raised only when every required step succeeds. Failures inside the
    ''' steps raise their own error statuses, and a hot link that isn't connected raises none here.
    ''' </summary>
    Public Sub StartConnection()
        If init() Then
            If RunSnapShot() Then
                If Not OnlySnapshot Then
                    If StartHotConnection() Then RaiseEvent ConnectionStatusChanged(ConnectStatus.connected)
                Else
                    RaiseEvent ConnectionStatusChanged(ConnectStatus.connected)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' For the first two connection types the key loses "UTIM" and its fields are read through
    ''' advise-wrapped requests; for the others only the text before the first underscore is kept,
    ''' so "123_A" becomes "123". A good result is "1,123,&lt;fields&gt;" and a bad one is "-1,123".
    ''' </summary>
    Public Function GetBondLineData(ByVal Key As String) As String
        Dim ret As String = ""
        Dim bondLine As String = ""
        Dim FixedKey As String
        If iConnectionType = ConnectType.Bizportal OrElse iConnectionType = ConnectType.Terminal Then
            FixedKey = Key.Replace("UTIM", "")
            bondLine = GetColdDataLine(FixedKey, True)
        Else
            FixedKey = Key.Split("_"c)(0)
            bondLine = GetColdDataLine(FixedKey, False)
        End If
        bondLine = bondLine.Replace(System.Environment.NewLine, "")
        If bondLine.Length > 0 AndAlso Not bondLine.Contains("ERROR") Then
            ret = ConnectDataType.Bond & "," & FixedKey & "," & bondLine
            iGetgoodData += 1
            iGoodDataChecked += 1
            ' The bad run is cleared only after 11 good lines in a row; a single bad line resets
            ' the good run to zero.
            If iGoodDataChecked > 10 Then
                iGoodDataChecked = 0
                iBadDataChecked = 0
            End If
        Else
            ret = "-1," & FixedKey
            iGetBadData += 1
            iBadDataChecked += 1
            iGoodDataChecked = 0
            ' On the 101st bad line without such a reset, a -99 line is written and "Error" is
            ' returned. write2File refuses that string, so callers must test for it themselves.
            If iBadDataChecked > 100 Then
                write2File("-99,100 Bad GetBondLineData Emety", True)
                Log_Control.Write2Log("Connection Problem GetBondLineData Emepty > 100", True, True)
                Return "Error"
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Reloads DdeFields.csv in order and skips duplicate lines, so each field appears once in
    ''' every bond line.
    ''' </summary>
    Public Function GetBondFieldsList()
        Dim FileName As String = TempDir & "quavitor/DdeFields.csv"
        fs = New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        sr = New IO.StreamReader(fs)
        Dim Line As String
        FieldsList.Clear()
        Line = sr.ReadLine()
        Do While Not Line Is Nothing
            If Not FieldsList.Contains(Line) Then FieldsList.Add(Line)
            Line = sr.ReadLine
        Loop
        sr.Close()
        fs.Close()
        sr.Dispose()
        fs.Dispose()
        Return True
    End Function
    ''' <summary>
    ''' For bond items the advised Value is ignored: the whole line is re-read field by field from
    ''' the cold link, so the written line carries every field. Work is done only when DDE_Pause
    ''' returns True. An "Error" here raises errConn but leaves the link running.
    ''' </summary>
    Private Sub Hot_DDE_Advise(ByVal Item As String, ByVal Value As String) Handles Hot_DDE.Advise
        If RunExit Then Exit Sub
        If Hot_DDE.DDE_Pause = True Then
            Select Case BondsListDic(Item)
                Case ConnectDataType.Bond
                    Dim Data As String = GetBondLineData(Item)
                    If Data = "Error" Then
                        RaiseEvent ConnectionStatusChanged(ConnectStatus.errConn)
                    Else
                        write2File(Data)
                    End If
                Case ConnectDataType.Convs, ConnectDataType.DollarFuture, ConnectDataType.ETF, ConnectDataType.FxRates
                    ' Non-bond values are written trimmed with newlines removed, so each one stays
                    ' a single output line, and each is counted as good data.
                    write2File(BondsListDic(Item) & "," & Item & "," & Value.Trim.Replace(System.Environment.NewLine, ""))
                    iGetgoodData += 1
            End Select
            ' RunExit is checked again so that DDE_Resume is not called once close has begun while
            ' the line above was being built.
            If RunExit Then Exit Sub
            If Hot_DDE.DDE_Resume = False Then
                Application.DoEvents()
            End If
        Else
            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Each pass reads element 0 under the lock and removes that same item afterwards, so items are
    ''' handled oldest first. The loop never exits and sleeps 200 ms between passes.
    ''' </summary>
    Public Sub CheckUpdates()
        Dim ln As String
        Do While True
            If NeededUpdateList.Count > 0 Then
                For I = 0 To NeededUpdateList.Count - 1
                    Dim ItemToUpdate As String
                    SyncLock NeededUpdateList
                        ItemToUpdate = NeededUpdateList(0)
                    End SyncLock
                    ln = GetColdDataLine(ItemToUpdate)
                    If Not ln Is Nothing Then
                        Application.DoEvents()
                    End If
                    SyncLock NeededUpdateList
                        NeededUpdateList.Remove(ItemToUpdate)
                    End SyncLock
                Next I
            End If
            Thread.Sleep(200)
        Loop
    End Sub
    ''' <summary>
    ''' Builds one comma-joined line with one column per field. For the first two connection types
    ''' the request item is the field name followed by the key, for example "FK"; for the others it
    ''' is the key followed by the field, "KF". A failed advise puts "ERROR" in its column, and
    ''' GetBondLineData rejects any line containing that text.
    ''' </summary>
    Public Function GetColdDataLine(ByVal Item As String, Optional ByVal NeedAdvise As Boolean = False)
        Dim ln As String = ""
        Dim FixedKey As String
        Dim AddKey As String
        Dim AdviseItem As String
        If iConnectionType = ConnectType.Bizportal OrElse iConnectionType = ConnectType.Terminal Then
            FixedKey = Item.Replace("UTIM", "")
        Else
            FixedKey = Item.Split("_"c)(0)
        End If
        For x = 0 To FieldsList.Count - 1
            If x > 0 Then
                ln = ln & ","
            End If
            AddKey = ""
            If iConnectionType = ConnectType.Bizportal OrElse iConnectionType = ConnectType.Terminal Then
                AddKey = FieldsList(x) & FixedKey
            Else
                AddKey = FixedKey & FieldsList(x)
            End If
            If NeedAdvise Then
                If Cold_DDE.DDE_StartAdvise(AddKey, True) Then
                    AdviseItem = Cold_DDE.DDE_Request(AddKey)
                    Cold_DDE.DDE_StopAdvise(AddKey)
                Else
                    AdviseItem = "ERROR"
                End If
            Else
                AdviseItem = Cold_DDE.DDE_Request(AddKey)
            End If
            ' Commas inside a value are removed so they can't shift the columns of the
            ' comma-separated output.
            If AdviseItem.Contains(",") Then AdviseItem = AdviseItem.Replace(",", "")
            If AdviseItem.Length = 1 AndAlso AdviseItem = " " Then 'See that we dont have empty value
                AdviseItem = ""
            End If
            ln = ln & AdviseItem
        Next
        ' With n fields the separators alone take n-1 characters, so this test needs at least two
        ' characters of data. For example, three empty fields give ",," (length 2), and "" is
        ' returned.
        If ln.Length > FieldsList.Count Then Return ln Else Return ""
    End Function
    Private Sub Cold_DDE_Advise(ByVal Item As String, ByVal Value As String) Handles Cold_DDE.Advise
    End Sub
    ''' <summary>
    ''' Deletes the file for the current FileIndex. init calls it before opening the output, and
    ''' write2File calls it on rollover, so the appending writer always starts from an empty file.
    ''' </summary>
    Public Sub ClearCurrectOutPutFile()
        Dim FileName As String = OutPutFileName.Replace("{0}", CStr(FileIndex))
        If IO.File.Exists(FileName) Then IO.File.Delete(FileName)
    End Sub
    ''' <summary>
    ''' Opens the writer lazily in append mode. Each line is written as "LineIndex,text,#", so
    ''' "99,Finish SnapShot" as the first line becomes "1,99,Finish SnapShot,#". Only the exact text
    ''' "Error" is refused; data containing "ERROR" is still written.
    ''' </summary>
    Public Function write2File(ByVal LineStr As String, Optional ByVal FlashFile As Boolean = False) As Boolean
        If wf Is Nothing OrElse wf.BaseStream Is Nothing Then
            wf = New IO.StreamWriter(OutPutFileName.Replace("{0}", CStr(FileIndex)), True)
        End If
        Dim writeLine As String
        If Not LineStr = "Error" Then
            writeLine = LineIndex & "," & LineStr & ",#"
            LineIndex += 1
            wf.WriteLine(writeLine)
            If LineIndex = 10000 Then
                wf.WriteLine("EndOfFile,#")
                wf.Flush()
                wf.Close()
                wf.Dispose()
                FileIndex += 1
                LineIndex = 1
                ClearCurrectOutPutFile()
                wf = New IO.StreamWriter(OutPutFileName.Replace("{0}", CStr(FileIndex)), True)
            Else
                If FlashFile Then
                    wf.Flush()
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The existence of haltrans.txt is a one-time signal: the file is deleted when found, so the
    ''' next call returns False until it is created again.
    ''' </summary>
    Public Function ChkClose() As Boolean
        If IO.File.Exists(CloseConnectionFileName) Then
            IO.File.Delete(CloseConnectionFileName)
            Return True
        Else
            Return False
        End If
    End Function
End Class
