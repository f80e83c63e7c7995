''' <summary>
''' The built program started as the other program starts it, in a folder that holds quavitor/,
''' on the display that the test command runs under.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' The built assembly runs under mono with the folder as the working directory, so its relative
    ''' quavitor/ paths resolve inside the test folder.
    ''' </summary>
    Private Shared Function StartProgram(ByVal Folder As ProviderFolder, ByVal Args As String) As Process
        Dim Exe = GetType(Connection_Control).Assembly.Location
        Return Process.Start(New ProcessStartInfo("mono", """" & Exe & """ " & Args) With {
            .UseShellExecute = False, .WorkingDirectory = Folder.Folder})
    End Function

    ''' <summary>
    ''' An empty haltrans.txt is the stop signal: the program must exit with code 0 within five
    ''' seconds and delete the file. Kill in Finally leaves no process running when an assertion
    ''' fails.
    ''' </summary>
    Private Shared Sub Halt(ByVal Folder As ProviderFolder, ByVal Program As Process)
        Try
            File.WriteAllText("quavitor/haltrans.txt", "")
            Assert.True(Program.WaitForExit(5000), "the program did not exit on the halt file")
            Assert.Equal(0, Program.ExitCode)
            Assert.False(File.Exists("quavitor/haltrans.txt"))
        Finally
            If Not Program.HasExited Then Program.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub UnknownProvider_ClearsOldOutputWritesCannotInitLogsTheErrorAndExitsOnTheHaltFile()
        Dim Folder As New ProviderFolder("1100")
        ' The old line must not survive: the output is expected to become exactly the single error
        ' line.
        File.WriteAllText("quavitor/DdeOutPut0.txt", "1,old,#" & vbLf)
        ' A log of 500001 characters is expected to be under 500000 once the program has started.
        File.WriteAllText("quavitor/Log.Txt", New String("x"c, 500001))
        Dim Program = StartProgram(Folder, "Nobody")
        Assert.True(ProviderFolder.WaitFor(Function() Folder.Output.SequenceEqual({"1,-99,Cannaot Init2,#"})))
        Dim Log = File.ReadAllText("quavitor/Log.Txt")
        Assert.True(Log.Length < 500000)
        Assert.Contains("iDDE DDE_Connect Err : Servise Or Topic isNot set", Log)
        Halt(Folder, Program)
    End Sub

    <Fact>
    Public Sub Megama_WritesTheSnapshotThenAppendsHotUpdates()
        Dim Folder As New ProviderFolder(String.Join(vbLf, "1100_A", "1200", "--FxRates--", "USD"))
        Folder.Provider("Megama.tbl.dde", "1100F1=101.5", "1100F2=2", "1200F1=99", "1200F2=1", "USD=3.7")
        Dim Program = StartProgram(Folder, "Megama")
        ' Four lines mean the snapshot is complete; the following sleep gives the hot link time to
        ' be set up before the change.
        Assert.True(ProviderFolder.WaitFor(Function() Folder.Output.Length = 4))
        Threading.Thread.Sleep(1000)
        ' Only USD changes, so only one line is expected to be appended.
        Folder.Provider("Megama.tbl.dde", "1100F1=101.5", "1100F2=2", "1200F1=99", "1200F2=1", "USD=3.8")
        Threading.Thread.Sleep(1000)
        Halt(Folder, Program)
        Assert.Equal({"1,1,1100,101.5,2,#", "2,1,1200,99,1,#", "3,3,USD,3.7,#", "4,99,Finish SnapShot,#",
                      "5,3,USD,3.8,#"}, Folder.Output)
    End Sub
End Class
