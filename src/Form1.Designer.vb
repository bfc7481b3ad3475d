Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        stopflag = 1
        Lanvovex2255Api.S2255_DeviceClose(hdev)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents PanelVideoWindow As System.Windows.Forms.Panel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.PanelVideoWindow = New System.Windows.Forms.Panel
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.ButtonStopStream = New System.Windows.Forms.Button
        Me.ButtonStartStream = New System.Windows.Forms.Button
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelVideoWindow
        '
        Me.PanelVideoWindow.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelVideoWindow.Location = New System.Drawing.Point(128, 91)
        Me.PanelVideoWindow.Name = "PanelVideoWindow"
        Me.PanelVideoWindow.Size = New System.Drawing.Size(609, 434)
        Me.PanelVideoWindow.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(520, 24)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(192, 24)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Button1)
        Me.GroupBox2.Location = New System.Drawing.Point(357, 13)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(120, 68)
        Me.GroupBox2.TabIndex = 12
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Single Grab"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(6, 24)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(88, 24)
        Me.Button1.TabIndex = 12
        Me.Button1.Text = "GrabFrame"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.ButtonStopStream)
        Me.GroupBox3.Controls.Add(Me.ButtonStartStream)
        Me.GroupBox3.Location = New System.Drawing.Point(128, 12)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(200, 69)
        Me.GroupBox3.TabIndex = 14
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Continuous Capture"
        '
        'ButtonStopStream
        '
        Me.ButtonStopStream.Location = New System.Drawing.Point(111, 21)
        Me.ButtonStopStream.Name = "ButtonStopStream"
        Me.ButtonStopStream.Size = New System.Drawing.Size(75, 23)
        Me.ButtonStopStream.TabIndex = 4
        Me.ButtonStopStream.Text = "Stop"
        '
        'ButtonStartStream
        '
        Me.ButtonStartStream.Location = New System.Drawing.Point(15, 21)
        Me.ButtonStartStream.Name = "ButtonStartStream"
        Me.ButtonStartStream.Size = New System.Drawing.Size(75, 23)
        Me.ButtonStartStream.TabIndex = 3
        Me.ButtonStartStream.Text = "Start"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(816, 550)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.PanelVideoWindow)
        Me.Name = "Form1"
        Me.Text = "2250 VB Simple Demo"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonStopStream As System.Windows.Forms.Button
    Friend WithEvents ButtonStartStream As System.Windows.Forms.Button

End Class
