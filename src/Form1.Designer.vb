Namespace Camera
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.white_board = New System.Windows.Forms.Button()
        Me.btnscreen2 = New System.Windows.Forms.Button()
        Me.air_server = New System.Windows.Forms.Button()
        Me.Camera = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnScreen1 = New System.Windows.Forms.Button()
        Me.btnrecord = New System.Windows.Forms.Button()
        Me.btnstop_recording = New System.Windows.Forms.Button()
        Me.btnpause = New System.Windows.Forms.Button()
        Me.btnresume = New System.Windows.Forms.Button()
        Me.btnfacecam = New System.Windows.Forms.Button()
        Me.btnwhiteboard = New System.Windows.Forms.Button()
        Me.btnzoom = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'white_board
        '
        Me.white_board.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.white_board.Location = New System.Drawing.Point(65, 121)
        Me.white_board.Name = "white_board"
        Me.white_board.Size = New System.Drawing.Size(75, 37)
        Me.white_board.TabIndex = 0
        Me.white_board.Text = "Screen 2 WhiteBoard"
        Me.ToolTip1.SetToolTip(Me.white_board, "Click Show Screen 2 and White Board")
        Me.white_board.UseVisualStyleBackColor = True
        '
        'btnscreen2
        '
        Me.btnscreen2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnscreen2.Location = New System.Drawing.Point(65, 92)
        Me.btnscreen2.Name = "btnscreen2"
        Me.btnscreen2.Size = New System.Drawing.Size(75, 23)
        Me.btnscreen2.TabIndex = 1
        Me.btnscreen2.Text = "Screen 2"
        Me.ToolTip1.SetToolTip(Me.btnscreen2, "Click To Show Screen 2")
        Me.btnscreen2.UseVisualStyleBackColor = True
        '
        'air_server
        '
        Me.air_server.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.air_server.Location = New System.Drawing.Point(65, 193)
        Me.air_server.Name = "air_server"
        Me.air_server.Size = New System.Drawing.Size(75, 23)
        Me.air_server.TabIndex = 2
        Me.air_server.Text = "Air Server"
        Me.ToolTip1.SetToolTip(Me.air_server, "Click To Show Air Server")
        Me.air_server.UseVisualStyleBackColor = True
        '
        'Camera
        '
        Me.Camera.Icon = CType(resources.GetObject("Camera.Icon"), System.Drawing.Icon)
        Me.Camera.Text = "Camera"
        Me.Camera.Visible = True
        '
        'btnScreen1
        '
        Me.btnScreen1.Location = New System.Drawing.Point(65, 63)
        Me.btnScreen1.Name = "btnScreen1"
        Me.btnScreen1.Size = New System.Drawing.Size(75, 23)
        Me.btnScreen1.TabIndex = 3
        Me.btnScreen1.Text = "Screen 1"
        Me.ToolTip1.SetToolTip(Me.btnScreen1, "Click To Switch Camera To Screen 1")
        Me.btnScreen1.UseVisualStyleBackColor = True
        '
        'btnrecord
        '
        Me.btnrecord.BackColor = System.Drawing.Color.SkyBlue
        Me.btnrecord.Location = New System.Drawing.Point(9, 9)
        Me.btnrecord.Margin = New System.Windows.Forms.Padding(0)
        Me.btnrecord.Name = "btnrecord"
        Me.btnrecord.Size = New System.Drawing.Size(57, 23)
        Me.btnrecord.TabIndex = 4
        Me.btnrecord.Text = "Record"
        Me.ToolTip1.SetToolTip(Me.btnrecord, "Click Here To Start Recording")
        Me.btnrecord.UseVisualStyleBackColor = False
        '
        'btnstop_recording
        '
        Me.btnstop_recording.BackColor = System.Drawing.Color.SkyBlue
        Me.btnstop_recording.Location = New System.Drawing.Point(9, 9)
        Me.btnstop_recording.Margin = New System.Windows.Forms.Padding(0)
        Me.btnstop_recording.Name = "btnstop_recording"
        Me.btnstop_recording.Size = New System.Drawing.Size(90, 23)
        Me.btnstop_recording.TabIndex = 5
        Me.btnstop_recording.Text = "Stop Recording"
        Me.ToolTip1.SetToolTip(Me.btnstop_recording, "Click Here To Start Recording")
        Me.btnstop_recording.UseVisualStyleBackColor = False
        Me.btnstop_recording.Visible = False
        '
        'btnpause
        '
        Me.btnpause.BackColor = System.Drawing.Color.SkyBlue
        Me.btnpause.Location = New System.Drawing.Point(110, 9)
        Me.btnpause.Margin = New System.Windows.Forms.Padding(0)
        Me.btnpause.Name = "btnpause"
        Me.btnpause.Size = New System.Drawing.Size(54, 23)
        Me.btnpause.TabIndex = 6
        Me.btnpause.Text = "Pause"
        Me.ToolTip1.SetToolTip(Me.btnpause, "Click Here To Start Recording")
        Me.btnpause.UseVisualStyleBackColor = False
        Me.btnpause.Visible = False
        '
        'btnresume
        '
        Me.btnresume.BackColor = System.Drawing.Color.OrangeRed
        Me.btnresume.Location = New System.Drawing.Point(110, 9)
        Me.btnresume.Margin = New System.Windows.Forms.Padding(0)
        Me.btnresume.Name = "btnresume"
        Me.btnresume.Size = New System.Drawing.Size(54, 23)
        Me.btnresume.TabIndex = 7
        Me.btnresume.Text = "Resume"
        Me.ToolTip1.SetToolTip(Me.btnresume, "Click Here To Start Recording")
        Me.btnresume.UseVisualStyleBackColor = False
        Me.btnresume.Visible = False
        '
        'btnfacecam
        '
        Me.btnfacecam.Location = New System.Drawing.Point(65, 164)
        Me.btnfacecam.Name = "btnfacecam"
        Me.btnfacecam.Size = New System.Drawing.Size(75, 23)
        Me.btnfacecam.TabIndex = 8
        Me.btnfacecam.Text = "FaceCam"
        Me.btnfacecam.UseVisualStyleBackColor = True
        '
        'btnwhiteboard
        '
        Me.btnwhiteboard.Location = New System.Drawing.Point(65, 222)
        Me.btnwhiteboard.Name = "btnwhiteboard"
        Me.btnwhiteboard.Size = New System.Drawing.Size(75, 23)
        Me.btnwhiteboard.TabIndex = 9
        Me.btnwhiteboard.Text = "WhiteBoard"
        Me.btnwhiteboard.UseVisualStyleBackColor = True
        '
        'btnzoom
        '
        Me.btnzoom.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.btnzoom.Location = New System.Drawing.Point(65, 35)
        Me.btnzoom.Name = "btnzoom"
        Me.btnzoom.Size = New System.Drawing.Size(75, 23)
        Me.btnzoom.TabIndex = 10
        Me.btnzoom.Text = "Zoom"
        Me.btnzoom.UseVisualStyleBackColor = False
        '
        'Form1
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(204, 261)
        Me.Controls.Add(Me.btnzoom)
        Me.Controls.Add(Me.btnwhiteboard)
        Me.Controls.Add(Me.btnfacecam)
        Me.Controls.Add(Me.btnresume)
        Me.Controls.Add(Me.btnstop_recording)
        Me.Controls.Add(Me.btnpause)
        Me.Controls.Add(Me.btnrecord)
        Me.Controls.Add(Me.btnScreen1)
        Me.Controls.Add(Me.air_server)
        Me.Controls.Add(Me.btnscreen2)
        Me.Controls.Add(Me.white_board)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(220, 300)
        Me.Name = "Form1"
        Me.Text = "Camera"
        Me.TransparencyKey = System.Drawing.Color.Transparent
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents white_board As System.Windows.Forms.Button
    Friend WithEvents btnscreen2 As System.Windows.Forms.Button
    Friend WithEvents air_server As System.Windows.Forms.Button
    Friend WithEvents Camera As System.Windows.Forms.NotifyIcon
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents btnScreen1 As System.Windows.Forms.Button
    Friend WithEvents btnrecord As System.Windows.Forms.Button
    Friend WithEvents btnstop_recording As System.Windows.Forms.Button
    Friend WithEvents btnpause As System.Windows.Forms.Button
    Friend WithEvents btnresume As System.Windows.Forms.Button
    Friend WithEvents btnfacecam As System.Windows.Forms.Button
    Friend WithEvents btnwhiteboard As System.Windows.Forms.Button
    Friend WithEvents btnzoom As System.Windows.Forms.Button
End Class
End Namespace
