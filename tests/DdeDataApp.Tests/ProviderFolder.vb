''' <summary>
''' A new folder with quavitor/BondList.csv and quavitor/DdeFields.csv, made the current folder as
''' the program is started in one. The DDE stand-in reads its provider files from there too.
''' </summary>
Public Class ProviderFolder
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ddedataapp-" & Guid.NewGuid.ToString("N"))

    Public Sub New(ByVal BondList As String, Optional ByVal Fields As String = "F1" & vbLf & "F2")
        Directory.CreateDirectory(Path.Combine(Folder, "quavitor"))
        Environment.CurrentDirectory = Folder
        File.WriteAllText("quavitor/BondList.csv", BondList)
        File.WriteAllText("quavitor/DdeFields.csv", Fields)
    End Sub

    ''' <summary>Writes the provider file of a service and topic, one item=value a line.</summary>
    Public Sub Provider(ByVal FileName As String, ByVal ParamArray Items() As String)
        File.WriteAllText(Path.Combine(Folder, FileName), String.Join(vbLf, Items) & vbLf)
    End Sub

    ''' <summary>The output file's lines, read beside the program's open writer.</summary>
    Public Function Output(Optional ByVal Index As Integer = 0) As String()
        Dim FileName = Path.Combine(Folder, "quavitor/DdeOutPut" & Index & ".txt")
        If Not File.Exists(FileName) Then Return New String() {}
        Using sr As New StreamReader(New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return sr.ReadToEnd.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 10) As Boolean
        Dim Until = Now.AddSeconds(Seconds)
        Do Until Condition() OrElse Now > Until
            Threading.Thread.Sleep(50)
        Loop
        Return Condition()
    End Function
End Class
