''' <summary>
''' Form1 as the program shows it, in the test's process: its arguments name no provider, so the
''' connection fails as Auto's does.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub Closing_TheWindowKeepsTheProgram_ASystemCloseEndsIt()
        Dim Folder As New ProviderFolder("1100")
        Dim Form As New Form1
        Form.Show()
        Form.Close()
        ' Without a window manager the window cannot be iconified, so only its staying is checked.
        Assert.False(Form.IsDisposed)
        Application.Exit()
        Assert.True(Form.IsDisposed)
    End Sub
End Class
