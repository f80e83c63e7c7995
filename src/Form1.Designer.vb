<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.btn_StartDDE = New System.Windows.Forms.Button
        Me.lbl_ConnStaus = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lbl_ConnCount = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.lbl_ConnBadCount = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.lbl_ConnName = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.btn_StopDDE = New System.Windows.Forms.Button
        Me.lbl_Test = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btn_StartDDE
        '
        Me.btn_StartDDE.Location = New System.Drawing.Point(17, 152)
        Me.btn_StartDDE.Name = "btn_StartDDE"
        Me.btn_StartDDE.Size = New System.Drawing.Size(159, 99)
        Me.btn_StartDDE.TabIndex = 0
        Me.btn_StartDDE.Text = "Start DDE"
        Me.btn_StartDDE.UseVisualStyleBackColor = True
        '
        'lbl_ConnStaus
        '
        Me.lbl_ConnStaus.ForeColor = System.Drawing.Color.Maroon
        Me.lbl_ConnStaus.Location = New System.Drawing.Point(71, 60)
        Me.lbl_ConnStaus.Name = "lbl_ConnStaus"
        Me.lbl_ConnStaus.Size = New System.Drawing.Size(187, 23)
        Me.lbl_ConnStaus.TabIndex = 1
        Me.lbl_ConnStaus.Text = "תקשורת לא מופעלת"
        Me.lbl_ConnStaus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(23, 60)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(49, 23)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "סטטוס :"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(25, 125)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "שדרים :"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_ConnCount
        '
        Me.lbl_ConnCount.ForeColor = System.Drawing.Color.Green
        Me.lbl_ConnCount.Location = New System.Drawing.Point(73, 120)
        Me.lbl_ConnCount.Name = "lbl_ConnCount"
        Me.lbl_ConnCount.Size = New System.Drawing.Size(50, 23)
        Me.lbl_ConnCount.TabIndex = 3
        Me.lbl_ConnCount.Text = "0"
        Me.lbl_ConnCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(129, 125)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(53, 13)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = " פגומים :"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_ConnBadCount
        '
        Me.lbl_ConnBadCount.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lbl_ConnBadCount.Location = New System.Drawing.Point(184, 120)
        Me.lbl_ConnBadCount.Name = "lbl_ConnBadCount"
        Me.lbl_ConnBadCount.Size = New System.Drawing.Size(50, 23)
        Me.lbl_ConnBadCount.TabIndex = 5
        Me.lbl_ConnBadCount.Text = "0"
        Me.lbl_ConnBadCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(23, 35)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(49, 23)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "חיבור :"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_ConnName
        '
        Me.lbl_ConnName.ForeColor = System.Drawing.Color.Maroon
        Me.lbl_ConnName.Location = New System.Drawing.Point(71, 35)
        Me.lbl_ConnName.Name = "lbl_ConnName"
        Me.lbl_ConnName.Size = New System.Drawing.Size(187, 23)
        Me.lbl_ConnName.TabIndex = 7
        Me.lbl_ConnName.Text = "לא קיים"
        Me.lbl_ConnName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'btn_StopDDE
        '
        Me.btn_StopDDE.Enabled = False
        Me.btn_StopDDE.Location = New System.Drawing.Point(182, 152)
        Me.btn_StopDDE.Name = "btn_StopDDE"
        Me.btn_StopDDE.Size = New System.Drawing.Size(84, 99)
        Me.btn_StopDDE.TabIndex = 9
        Me.btn_StopDDE.Text = "Stop DDE"
        Me.btn_StopDDE.UseVisualStyleBackColor = True
        '
        'lbl_Test
        '
        Me.lbl_Test.Location = New System.Drawing.Point(26, 87)
        Me.lbl_Test.Name = "lbl_Test"
        Me.lbl_Test.Size = New System.Drawing.Size(211, 23)
        Me.lbl_Test.TabIndex = 10
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.Controls.Add(Me.lbl_Test)
        Me.Controls.Add(Me.btn_StopDDE)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.lbl_ConnName)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lbl_ConnBadCount)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lbl_ConnCount)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lbl_ConnStaus)
        Me.Controls.Add(Me.btn_StartDDE)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "Form1"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.Text = "Triple - A חלונית תקשורת"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btn_StartDDE As System.Windows.Forms.Button
    Friend WithEvents lbl_ConnStaus As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lbl_ConnCount As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lbl_ConnBadCount As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lbl_ConnName As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents btn_StopDDE As System.Windows.Forms.Button
    Friend WithEvents lbl_Test As System.Windows.Forms.Label

End Class
