Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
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
        Me.txtResults = New System.Windows.Forms.TextBox
        Me.btnLocateHA7Nets = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.gbBusmasterSelection = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.rbHA7Net = New System.Windows.Forms.RadioButton
        Me.rbHA7E = New System.Windows.Forms.RadioButton
        Me.Label3 = New System.Windows.Forms.Label
        Me.btnReadDS18S20s = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.btnReadDS18B20s = New System.Windows.Forms.Button
        Me.gbBusmasterSelection.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtResults
        '
        Me.txtResults.Location = New System.Drawing.Point(8, 16)
        Me.txtResults.MaxLength = 65536
        Me.txtResults.Multiline = True
        Me.txtResults.Name = "txtResults"
        Me.txtResults.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtResults.Size = New System.Drawing.Size(704, 200)
        Me.txtResults.TabIndex = 0
        Me.txtResults.Text = "txtResults"
        '
        'btnLocateHA7Nets
        '
        Me.btnLocateHA7Nets.Location = New System.Drawing.Point(16, 256)
        Me.btnLocateHA7Nets.Name = "btnLocateHA7Nets"
        Me.btnLocateHA7Nets.Size = New System.Drawing.Size(104, 23)
        Me.btnLocateHA7Nets.TabIndex = 1
        Me.btnLocateHA7Nets.Text = "Locate HA7Nets"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(128, 256)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(264, 32)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Uses the HA7Net's multicast discovery mechanism to locate all of the HA7Nets on " & _
            "the network."
        '
        'gbBusmasterSelection
        '
        Me.gbBusmasterSelection.Controls.Add(Me.Label2)
        Me.gbBusmasterSelection.Controls.Add(Me.txtPort)
        Me.gbBusmasterSelection.Controls.Add(Me.rbHA7Net)
        Me.gbBusmasterSelection.Controls.Add(Me.rbHA7E)
        Me.gbBusmasterSelection.Location = New System.Drawing.Point(408, 224)
        Me.gbBusmasterSelection.Name = "gbBusmasterSelection"
        Me.gbBusmasterSelection.Size = New System.Drawing.Size(296, 144)
        Me.gbBusmasterSelection.TabIndex = 3
        Me.gbBusmasterSelection.TabStop = False
        Me.gbBusmasterSelection.Text = "Busmaster Selection"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(24, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Port / Address:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(24, 112)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(216, 20)
        Me.txtPort.TabIndex = 2
        Me.txtPort.Text = ""
        '
        'rbHA7Net
        '
        Me.rbHA7Net.Location = New System.Drawing.Point(24, 56)
        Me.rbHA7Net.Name = "rbHA7Net"
        Me.rbHA7Net.TabIndex = 1
        Me.rbHA7Net.Text = "HA7Net"
        '
        'rbHA7E
        '
        Me.rbHA7E.Location = New System.Drawing.Point(24, 24)
        Me.rbHA7E.Name = "rbHA7E"
        Me.rbHA7E.TabIndex = 0
        Me.rbHA7E.Text = "HA7E"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(128, 296)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(264, 24)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Reads temperature data from DS18S20s"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnReadDS18S20s
        '
        Me.btnReadDS18S20s.Location = New System.Drawing.Point(16, 296)
        Me.btnReadDS18S20s.Name = "btnReadDS18S20s"
        Me.btnReadDS18S20s.Size = New System.Drawing.Size(104, 23)
        Me.btnReadDS18S20s.TabIndex = 4
        Me.btnReadDS18S20s.Text = "Read DS18S20's"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(128, 336)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(264, 24)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Reads temperature data from DS18B20s"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnReadDS18B20s
        '
        Me.btnReadDS18B20s.Location = New System.Drawing.Point(16, 336)
        Me.btnReadDS18B20s.Name = "btnReadDS18B20s"
        Me.btnReadDS18B20s.Size = New System.Drawing.Size(104, 23)
        Me.btnReadDS18B20s.TabIndex = 6
        Me.btnReadDS18B20s.Text = "Read DS18B20's"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(728, 478)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.btnReadDS18B20s)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnReadDS18S20s)
        Me.Controls.Add(Me.gbBusmasterSelection)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnLocateHA7Nets)
        Me.Controls.Add(Me.txtResults)
        Me.Name = "Form1"
        Me.Text = "PELLELIX VB.Net Sample Application"
        Me.gbBusmasterSelection.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents txtResults As System.Windows.Forms.TextBox
    Friend WithEvents btnLocateHA7Nets As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents gbBusmasterSelection As System.Windows.Forms.GroupBox
    Friend WithEvents rbHA7E As System.Windows.Forms.RadioButton
    Friend WithEvents rbHA7Net As System.Windows.Forms.RadioButton
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnReadDS18S20s As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnReadDS18B20s As System.Windows.Forms.Button

End Class
