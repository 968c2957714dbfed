<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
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
        Me.timerStatusPoll = New System.Windows.Forms.Timer(Me.components)
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.cmbRefreshInterval = New System.Windows.Forms.ComboBox()
        Me.lblRefreshInterval = New System.Windows.Forms.Label()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.lblLastUpdate = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'timerStatusPoll
        '
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(175, 3)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(81, 21)
        Me.btnConnect.TabIndex = 3
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(113, 4)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(56, 20)
        Me.txtPort.TabIndex = 4
        Me.txtPort.Text = "14710"
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(0, 4)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(107, 20)
        Me.txtIP.TabIndex = 5
        Me.txtIP.Text = "127.0.0.1"
        '
        'cmbRefreshInterval
        '
        Me.cmbRefreshInterval.FormattingEnabled = True
        Me.cmbRefreshInterval.Location = New System.Drawing.Point(467, 4)
        Me.cmbRefreshInterval.Name = "cmbRefreshInterval"
        Me.cmbRefreshInterval.Size = New System.Drawing.Size(73, 21)
        Me.cmbRefreshInterval.TabIndex = 6
        '
        'lblRefreshInterval
        '
        Me.lblRefreshInterval.AutoSize = True
        Me.lblRefreshInterval.Location = New System.Drawing.Point(373, 7)
        Me.lblRefreshInterval.Name = "lblRefreshInterval"
        Me.lblRefreshInterval.Size = New System.Drawing.Size(88, 13)
        Me.lblRefreshInterval.TabIndex = 7
        Me.lblRefreshInterval.Text = "Refresh Interval :"
        '
        'ListView1
        '
        Me.ListView1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ListView1.Location = New System.Drawing.Point(0, 30)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(540, 383)
        Me.ListView1.TabIndex = 8
        Me.ListView1.UseCompatibleStateImageBehavior = False
        '
        'lblLastUpdate
        '
        Me.lblLastUpdate.AutoSize = True
        Me.lblLastUpdate.Location = New System.Drawing.Point(262, 7)
        Me.lblLastUpdate.Name = "lblLastUpdate"
        Me.lblLastUpdate.Size = New System.Drawing.Size(95, 13)
        Me.lblLastUpdate.TabIndex = 9
        Me.lblLastUpdate.Text = "Last Update: none"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(541, 415)
        Me.Controls.Add(Me.lblLastUpdate)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.lblRefreshInterval)
        Me.Controls.Add(Me.cmbRefreshInterval)
        Me.Controls.Add(Me.txtIP)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.btnConnect)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "VoiceGuide Line Status Monitor"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents timerStatusPoll As System.Windows.Forms.Timer
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents txtIP As System.Windows.Forms.TextBox
    Friend WithEvents cmbRefreshInterval As System.Windows.Forms.ComboBox
    Friend WithEvents lblRefreshInterval As System.Windows.Forms.Label
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents lblLastUpdate As System.Windows.Forms.Label

End Class
