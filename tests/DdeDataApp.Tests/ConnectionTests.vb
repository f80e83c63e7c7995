Imports DdeDataApp.Connection_Control

''' <summary>
''' Connection_Control and DDE_Control joined as Form1 joins them, against the DDE stand-in with
''' provider files that each test writes.
''' </summary>
Public Class ConnectionTests
    ''' <summary>
    ''' Every status raised by any connection the test starts is collected here in order, so
    ''' Statuses.Last is whichever status fired most recently.
    ''' </summary>
    Private ReadOnly Statuses As New List(Of ConnectStatus)

    Private Function Start(ByVal Type As ConnectType, Optional ByVal OnlySnapshot As Boolean = False) As Connection_Control
        Dim Conn As New Connection_Control(Type)
        Conn.OnlySnapshot = OnlySnapshot
        ' The handler is attached before StartConnection so the first status raised during start
        ' is recorded; the not-running test expects Init and then errInit as the first two.
        AddHandler Conn.ConnectionStatusChanged, AddressOf Statuses.Add
        Conn.StartConnection()
        Return Conn
    End Function

    Private Shared Function Keys(ByVal Prefix As String, ByVal First As Integer, ByVal Last As Integer) As String
        ' Builds Last - First + 1 keys joined by line feeds; for example, Keys("R", 1, 3) gives
        ' "R1", "R2" and "R3" on three lines.
        Return String.Join(vbLf, Enumerable.Range(First, Last - First + 1).Select(Function(i) Prefix & i))
    End Function

    <Fact>
    Public Sub Output_NumbersLinesAndRollsOverAfter9999ClearingTheNextFile()
        Dim Folder As New ProviderFolder("")
        ' File 1 already holds a line here, so the check on Folder.Output(1) proves it is emptied
        ' when output rolls over into it.
        File.WriteAllText("quavitor/DdeOutPut1.txt", "old" & vbLf)
        Dim Conn As New Connection_Control(ConnectType.Megama)
        For i = 1 To 10000
            Conn.write2File("L" & i)
        Next
        Assert.False(Conn.write2File("Error"))
        Conn.write2File("last", True)

        Dim First = Folder.Output(0)
        Assert.Equal(10000, First.Length)
        Assert.Equal("1,L1,#", First(0))
        Assert.Equal("9999,L9999,#", First(9998))
        Assert.Equal("EndOfFile,#", First(9999))
        Assert.Equal({"1,L10000,#", "2,last,#"}, Folder.Output(1))
    End Sub

    <Fact>
    Public Sub Megama_SnapshotTypesKeysBySectionAndNamesItemsKeyThenField()
        ' Keys before the first header are bonds of type 1, and their provider items are key then
        ' field, such as "1100F1". The sections map Convs, FxRates, DollarFuture, ETF and Bonds to
        ' types 2, 3, 4, 5 and 1. "1100_A" is written as 1100 and "1,234" as 1234. The expected
        ' output has no line for the second EUR.
        Dim Folder As New ProviderFolder(String.Join(vbLf, "1100_A", "--Convs--", "EUR", "--FxRates--", "USD",
            "--DollarFuture--", "DF", "--ETF--", "ETF1", "EUR", "--Bonds--", "1200"))
        Folder.Provider("Megama.tbl.dde", "1100F1=101.5", "1100F2=1,234", "EUR=4.1", "USD=3.7", "DF=3.8",
                        "ETF1=250", "1200F1=99", "1200F2=7")
        Dim Conn = Start(ConnectType.Megama, True)
        Try
            ' The first column counts lines, the second is the type, and 99 marks the end of the
            ' snapshot; GetgoodData is expected to be 2, although six data lines are written.
            Assert.Equal({"1,1,1100,101.5,1234,#", "2,2,EUR,4.1,#", "3,3,USD,3.7,#", "4,4,DF,3.8,#",
                          "5,5,ETF1,250,#", "6,1,1200,99,7,#", "7,99,Finish SnapShot,#"}, Folder.Output)
            Assert.Equal(2, Conn.GetgoodData)
        Finally
            Conn.close()
        End Try
    End Sub

    <Fact>
    Public Sub Bizportal_SnapshotReadsFieldThenKeyWithoutUtimThroughAdvise()
        ' For Bizportal, the "UTIM" prefix is dropped from the written key and items are field
        ' then key ("F11100"). A missing item (GBP) gives an ERROR value on a normal type-2 line.
        Dim Folder As New ProviderFolder(String.Join(vbLf, "UTIM1100", "--Convs--", "EUR", "GBP"))
        Folder.Provider("STAR32.DDE.dde", "F11100=5", "F21100=6", "EUR=4.1")
        Dim Conn = Start(ConnectType.Bizportal, True)
        Try
            Assert.Equal({"1,1,1100,5,6,#", "2,2,EUR,4.1,#", "3,2,GBP,ERROR,#", "4,99,Finish SnapShot,#"}, Folder.Output)
        Finally
            Conn.close()
        End Try
    End Sub

    <Fact>
    Public Sub HotLink_UpdateAppendsLinesAndABondIsReadWhole_StopEndsTheLinks_StartWritesTheSnapshotAgain()
        Dim Folder As New ProviderFolder(String.Join(vbLf, "1100_A", "--FxRates--", "USD"))
        Folder.Provider("Megama.tbl.dde", "1100_A=1", "1100F1=101.5", "1100F2=2", "USD=3.7")
        ' OnlySnapshot is left False, so a hot link follows the snapshot.
        Dim Conn = Start(ConnectType.Megama)
        Try
            Assert.Equal(ConnectStatus.connected, Statuses.Last)
            ' Rewriting the provider file changes every value; the test waits until GetgoodData
            ' reaches 3.
            Folder.Provider("Megama.tbl.dde", "1100_A=2", "1100F1=102", "1100F2=2", "USD=3.8")
            Assert.True(ProviderFolder.WaitFor(Function() Conn.GetgoodData = 3))
        Finally
            Conn.close()
        End Try
        Dim Lines = Folder.Output
        ' Three snapshot lines plus two update lines; the updates may come in either order, hence
        ' Contains over Skip(3).
        Assert.Equal(5, Lines.Length)
        ' The bond update carries both F1 and F2, so a change reported for the bond reads all its
        ' fields.
        Assert.Contains("4,1,1100,102,2,#", Lines.Skip(3))
        Assert.Contains("5,3,USD,3.8,#", Lines.Skip(3))

        Folder.Provider("Megama.tbl.dde", "1100_A=3", "1100F1=103", "1100F2=2", "USD=3.9")
        ' After close, no further lines may appear even though the values changed again.
        Threading.Thread.Sleep(600)
        Assert.Equal(Lines, Folder.Output)
        Conn = Start(ConnectType.Megama)
        Conn.close()
        Assert.Equal({"1,1,1100,103,2,#", "2,3,USD,3.9,#", "3,99,Finish SnapShot,#"}, Folder.Output)
    End Sub

    <Fact>
    Public Sub OnlySnapShot_StartsNoLink()
        Dim Folder As New ProviderFolder(String.Join(vbLf, "--FxRates--", "USD"))
        Folder.Provider("Megama.tbl.dde", "USD=3.7")
        Dim Conn = Start(ConnectType.Megama, True)
        Try
            ' With OnlySnapshot, this change must never be written.
            Folder.Provider("Megama.tbl.dde", "USD=3.8")
            Threading.Thread.Sleep(600)
            Assert.Equal({"1,3,USD,3.7,#", "2,99,Finish SnapShot,#"}, Folder.Output)
            Assert.Equal(ConnectStatus.connected, Statuses.Last)
        Finally
            Conn.close()
        End Try
    End Sub

    <Fact>
    Public Sub HotLink_SixteenFailedAdvisesInARowStopIt()
        ' No key has an item in the provider, so every advise fails; after 16 in a row the last
        ' line reports the stop and the status is errHotAdvisesConn.
        Dim Folder As New ProviderFolder(String.Join(vbLf, "--FxRates--", Keys("R", 1, 16)))
        Folder.Provider("Megama.tbl.dde", "OTHER=1")
        Dim Conn = Start(ConnectType.Megama)
        Try
            Assert.Equal("18,-99,Bad Too Much Start Advise,#", Folder.Output.Last)
            Assert.Equal(ConnectStatus.errHotAdvisesConn, Statuses.Last)
        Finally
            Conn.close()
        End Try
    End Sub

    <Fact>
    Public Sub ProviderNotRunning_WritesCannotInit()
        Dim Folder As New ProviderFolder("1100")
        Dim Conn = Start(ConnectType.Megama)
        Conn.close()
        ' With no provider file, the single output line is this -99 line, spelled as the program
        ' writes it.
        Assert.Equal({"1,-99,Cannaot Init2,#"}, Folder.Output)
        Assert.Equal({ConnectStatus.Init, ConnectStatus.errInit}, Statuses.Take(2).ToArray)

        ' Stop DDE and Start DDE, more times than the stand-in has DDEML instances, then the provider comes up.
        For i = 1 To 64
            ' These 64 start-and-close cycles must still leave a later connection able to reach
            ' the provider once it appears.
            Start(ConnectType.Megama).close()
        Next
        Folder.Provider("Megama.tbl.dde", "1100F1=1", "1100F2=2")
        Start(ConnectType.Megama, True).close()
        Assert.Equal({"1,1,1100,1,2,#", "2,99,Finish SnapShot,#"}, Folder.Output)
    End Sub

    <Fact>
    Public Sub BadData_IsCountedAndPast100BadReadsTheSnapshotStops()
        ' Each absent key before the sections writes a -1 line; the 101st bad read writes the -99
        ' line instead and ends the snapshot, so USD is never read.
        Dim Folder As New ProviderFolder(Keys("K", 1, 101) & vbLf & "--FxRates--" & vbLf & "USD")
        Folder.Provider("Megama.tbl.dde", "USD=3.7")
        Dim Conn = Start(ConnectType.Megama)
        Conn.close()
        Dim Lines = Folder.Output
        Assert.Equal(101, Lines.Length)
        Assert.Equal("1,-1,K1,#", Lines(0))
        Assert.Equal("100,-1,K100,#", Lines(99))
        Assert.Equal("101,-99,100 Bad GetBondLineData Emety,#", Lines(100))
        Assert.Equal(101, Conn.GetBadData)
        Assert.Contains(ConnectStatus.errSnapShot, Statuses)
    End Sub

    <Fact>
    Public Sub BadData_ElevenGoodReadsInARowResetTheBadCount()
        Dim Folder As New ProviderFolder(Keys("K", 1, 100) & vbLf & Keys("G", 1, 11) & vbLf & Keys("K", 101, 200))
        ' Each string holds two items joined by a line feed, such as "G1F1=1" and "G1F2=1".
        Folder.Provider("Megama.tbl.dde", Enumerable.Range(1, 11).Select(Function(i) "G" & i & "F1=" & i & vbLf & "G" & i & "F2=1").ToArray)
        Dim Conn = Start(ConnectType.Megama, True)
        Conn.close()
        Dim Lines = Folder.Output
        Assert.Equal("212,99,Finish SnapShot,#", Lines.Last)
        Assert.Equal(200, Conn.GetBadData)
        Assert.Equal(11, Conn.GetgoodData)
    End Sub
End Class
