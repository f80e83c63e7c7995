' Three classes work together here: a file-size helper, a shared append-only log writer, and a
' tray-resident form that drives a Connection_Control. The form picks the connection type from the
' command line and builds the connection. It then reflects status events in its tray icon and
' labels, and polls the connection's counters and close request on a timer. The log writer opens
' its file once per run and deletes an oversized file before that first open. Closing the form
' hides it to the tray unless isExitWin is set or Windows itself ends the session.
Imports System.Threading
Imports System.IO

Public Class Files_Control
    ''' <summary>
    ''' Returns the length in bytes, -1 when the file does not exist, and -2 when any exception is
    ''' thrown. Both negative values fail the size test in Write2Log, so an unreadable log is never
    ''' deleted.
    ''' </summary>
    Public Shared Function GetFileSize(ByVal FileFullPath As String) As Long
        Try
            If File.Exists(FileFullPath) = True Then
                Dim thisFile As New System.IO.FileInfo(FileFullPath)
                Return thisFile.Length
            Else
                Return -1
            End If

        Catch ex As Exception
            Return -2
        End Try
    End Function
End Class
Public Class Log_Control


    ''' <summary>
    ''' When False, Write2Log returns False at once and never touches the file.
    ''' </summary>
    Private Shared GWriteLog As Boolean = True
    Private Shared objLocker As New Object() ' Object thats used to lock the file pointer.
    ''' <summary>
    ''' Opened lazily by the first logged line and then kept open. Every later call reuses the same
    ''' writer.
    ''' </summary>
    Private Shared objWriter As StreamWriter = Nothing
    ''' <summary>
    ''' File.CreateText does not create folders, so the quavitor folder must already exist under
    ''' TempDir. Otherwise the first write fails into the Catch block and shows a message box.
    ''' </summary>
    Private Shared File_Name As String = Connection_Control.TempDir & "quavitor/Log.Txt"

   
    Public Shared Function Write2Log(ByVal Str As String, Optional ByVal NewLine As Boolean = True, Optional ByVal ShowTime As Boolean = True) As Boolean
        Try
            ' Any message containing "err", in any letter case, pumps the UI message queue before
            ' being logged.
            If Str.ToLower.Contains("err") Then
                Application.DoEvents()
            End If

            If GWriteLog = False Then
                Return False
            End If
            ' objLocker serialises both the lazy creation of the writer and every write. Two
            ' threads therefore can never both see objWriter as Nothing and open the file twice.
            SyncLock objLocker
                If objWriter Is Nothing Then
                    If System.IO.File.Exists(File_Name) = False Then
                        System.IO.File.CreateText(File_Name).Close()
                    Else
                        ' The size check runs only while objWriter is Nothing, so at most once per
                        ' run. For example, a 600000-byte log is deleted and the append-mode
                        ' writer below starts a new file. Growth after that point is not checked.
                        If Files_Control.GetFileSize(File_Name) > 500000 Then
                            System.IO.File.Delete(File_Name)
                        End If
                    End If

                    ' Append mode keeps the earlier lines of a log that is under the limit.
                    objWriter = New StreamWriter(File_Name, True)
                End If
                SyncLock objWriter
                    Dim StrLine As String
                    StrLine = ""
                    If ShowTime = True Then
                        ' Gives "short date | long time = message", formatted by the current
                        ' culture.
                        StrLine = Now.ToShortDateString & " | " & Now.ToLongTimeString & " = " & Str
                    Else
                        StrLine = Str
                    End If
                    If NewLine = True Then
                        objWriter.WriteLine(StrLine)
                    Else
                        objWriter.Write(StrLine)
                    End If
                    ' The flush makes each line reach the disk at once, because the writer itself
                    ' stays open for the life of the process.
                    objWriter.Flush()
                End SyncLock
            End SyncLock
        Catch ex As Exception
            ' A failure leaves objWriter as it was and reports False to the caller.
            MsgBox("שגיאה בעת כתיבת לוג : " & ex.Message & " Place :" & ex.StackTrace)
            Return False
        End Try
        Return True
    End Function

End Class

Public Class Form1
    ''' <summary>
    ''' Holds Nothing while the connection is stopped. StartConnection sets it, CloseConnection
    ''' clears it, and Timer1_Tick checks it before reading it.
    ''' </summary>
    Dim iConn As Connection_Control
    Dim isExitWin As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so that MouseUp stays wired even when ShowTrayIcon assigns a new
    ''' NotifyIcon.
    ''' </summary>
    Private WithEvents _trayIcon As New NotifyIcon
    Dim ContextMenu1 As New ContextMenu

    ''' <summary>
    ''' A close with isExitWin set, or one that the user did not ask for (shutdown, logoff,
    ''' Application.Exit), goes through. A user's close is cancelled and the form drops to the tray,
    ''' so every exit path of the program's own must set isExitWin before calling Me.Close.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If isExitWin = True OrElse e.CloseReason <> CloseReason.UserClosing Then
            CloseConnection()
            e.Cancel = False
        Else
            e.Cancel = True
            Me.WindowState = FormWindowState.Minimized
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs once: Mono raises Load again whenever the handle is recreated (ShowInTaskbar in Form1_Resize).
        Static Loaded As Boolean
        If Loaded Then Exit Sub Else Loaded = True
        ' The Exit menu item goes through ExitWin, which sets isExitWin so that FormClosing does
        ' not just minimise.
        ContextMenu1.MenuItems.Add("E&xit", AddressOf ExitWin)
        ShowTrayIcon()
        btn_StartDDE.Enabled = False
        StartConnection()
        btn_StopDDE.Enabled = True

        ' Starting minimised triggers Form1_Resize, which hides the taskbar button and leaves only
        ' the tray icon.
        Me.WindowState = FormWindowState.Minimized
    End Sub
    Sub ExitWin()
        ' FormClosing calls CloseConnection again. That second call finds iConn Nothing and only
        ' resets the buttons.
        CloseConnection()
        isExitWin = True
        Me.Close()
    End Sub
    Private Sub Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        HideTrayIcon()
    End Sub

    Private Sub btn_StartDde_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_StartDDE.Click
        btn_StartDDE.Enabled = False
        StartConnection()
        btn_StopDDE.Enabled = True
    End Sub

    Private Sub btn_StopDDE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_StopDDE.Click
        CloseConnection()
    End Sub

    Sub StartConnection()
        ' Index 0 holds the program path, so arg(1) is the first real argument. For example,
        ' "Megama OnlySnapShot" gives a Megama connection in snapshot-only mode. An unknown name
        ' gives Auto mode with the name in the label. No argument gives Auto mode and leaves the
        ' label untouched.
        Dim arg As String() = System.Environment.GetCommandLineArgs()
        Dim ConnType As Connection_Control.ConnectType
        If arg.Length > 1 Then
            Select Case arg(1)
                Case "Bizportal"
                    ConnType = Connection_Control.ConnectType.Bizportal
                    Me.lbl_ConnName.Text = "חיבור לביזפורטל"
                Case "Megama"
                    ConnType = Connection_Control.ConnectType.Megama
                    Me.lbl_ConnName.Text = "חיבור למגמה 2000"
                Case "Tiker"
                    ConnType = Connection_Control.ConnectType.Tiker
                    Me.lbl_ConnName.Text = "חיבור לטיקר / מבזק"
                Case "Terminal"
                    ConnType = Connection_Control.ConnectType.Terminal
                    Me.lbl_ConnName.Text = "חיבור לטרמינל"
                Case "TradeOne"
                    ConnType = Connection_Control.ConnectType.TradeOne
                    Me.lbl_ConnName.Text = "חיבור לTradeOne - גלובס"
                Case Else
                    ConnType = Connection_Control.ConnectType.Auto
                    Me.lbl_ConnName.Text = "חיבור ל" & arg(1) & " -מצב אוטומטי"
            End Select
            lbl_ConnName.ForeColor = Drawing.Color.DarkGreen
        Else
            ConnType = Connection_Control.ConnectType.Auto
        End If

        iConn = New Connection_Control(ConnType)

        ' The snapshot flag is honoured only when exactly two arguments follow the program path.
        ' It is set before StartConnection runs.
        If arg.Length = 3 Then
            If arg(2) = "OnlySnapShot" Then
                iConn.OnlySnapshot = True
            End If
        End If

        ' The handler is attached before StartConnection so that the earliest status changes are
        ' seen.
        AddHandler iConn.ConnectionStatusChanged, AddressOf iConn_ConnectionStatusChanged
        iConn.StartConnection()
    End Sub

    Sub CloseConnection()
        If Not iConn Is Nothing Then
            iConn.close(True)
            iConn = Nothing
        End If

        btn_StopDDE.Enabled = False
        btn_StartDDE.Enabled = True

    End Sub

    Sub ShowTrayIcon()
        _trayIcon = New NotifyIcon
        ' The bitmap is turned into an icon handle, and the tray icon is built from that handle.
        Dim BMP As New Bitmap(My.Resources._200)
        Dim hIcon As IntPtr = BMP.GetHicon
        _trayIcon.Icon = Icon.FromHandle(hIcon)
        _trayIcon.ContextMenu = Me.ContextMenu1
        _trayIcon.Visible = True
    End Sub

    Sub HideTrayIcon()
        _trayIcon.Visible = False
    End Sub

    ''' <summary>
    ''' Statuses without a bitmap of their own (closing, disconnected, snapshot, errors and others)
    ''' keep the default _200 image.
    ''' </summary>
    Private Sub iConn_ConnectionStatusChanged(ByVal Status As Connection_Control.ConnectStatus)
        Dim BMP As New Bitmap(My.Resources._200)

        Select Case Status
            Case Connection_Control.ConnectStatus.Init
                BMP = New Bitmap(My.Resources._201)
                lbl_ConnStaus.Text = "מאתחל תקשורת"
            Case Connection_Control.ConnectStatus.connecting
                BMP = New Bitmap(My.Resources._202)
                lbl_ConnStaus.Text = "יצירת חיבור חם"
            Case Connection_Control.ConnectStatus.Connected
                BMP = New Bitmap(My.Resources._203)
                lbl_ConnStaus.Text = "תקשורת מחוברת"
            Case Connection_Control.ConnectStatus.closeing
                lbl_ConnStaus.Text = "ניתוק תקשורת"
            Case Connection_Control.ConnectStatus.Disconnected
                lbl_ConnStaus.Text = "תקשורת מנותקת"

            Case Connection_Control.ConnectStatus.RunSnapShot
                lbl_ConnStaus.Text = "מריץ חיבור ראשוני"
            Case Connection_Control.ConnectStatus.errInit, Connection_Control.ConnectStatus.errSnapShot, Connection_Control.ConnectStatus.errConn
                ' Error statuses close the connection but leave iConn assigned and the buttons
                ' unchanged. Timer1_Tick therefore keeps reading its counters.
                iConn.close(True)
            Case Connection_Control.ConnectStatus.errHotAdvisesConn
                iConn.close(True)
            Case Else
                lbl_ConnStaus.Text = "תקשורת " & Status.ToString
        End Select

        Dim hIcon As IntPtr = BMP.GetHicon
        _trayIcon.Icon = Icon.FromHandle(hIcon)

    End Sub

    ''' <summary>
    ''' The counters are copied to the labels on every tick. When ChkClose reports True, isExitWin
    ''' is set first so that the later Me.Close really ends the program instead of minimising.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If Not iConn Is Nothing Then
            lbl_ConnCount.Text = iConn.GetgoodData
            lbl_ConnBadCount.Text = iConn.GetBadData

            If isExitWin = False Then
                If iConn.ChkClose = True Then
                    isExitWin = True
                    iConn.close(True)
                    Me.Close()
                End If
            End If
        End If
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' While minimised, the form has no taskbar button and is reached only through the tray
        ' icon.
        If Me.WindowState = FormWindowState.Minimized Then
            Me.ShowInTaskbar = False
        Else
            Me.ShowInTaskbar = True
        End If
    End Sub

    Private Sub ContextMenuStrip1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub _trayIcon_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _trayIcon.MouseUp
        ' A right click is left to the NotifyIcon, which shows its context menu. Any other button
        ' restores the window.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Exit Sub
        End If

        Me.WindowState = FormWindowState.Normal
        Me.ShowInTaskbar = True
    End Sub
End Class
