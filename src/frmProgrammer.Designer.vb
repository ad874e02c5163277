<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgrammer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgrammer))
        Me.btnWrite = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.btnFile = New System.Windows.Forms.Button()
        Me.pbSend = New System.Windows.Forms.ProgressBar()
        Me.timStart = New System.Windows.Forms.Timer(Me.components)
        Me.ofdFirmware = New System.Windows.Forms.OpenFileDialog()
        Me.timProgress = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnWrite
        '
        Me.btnWrite.Location = New System.Drawing.Point(346, 88)
        Me.btnWrite.Name = "btnWrite"
        Me.btnWrite.Size = New System.Drawing.Size(85, 29)
        Me.btnWrite.TabIndex = 0
        Me.btnWrite.Text = "Programuj"
        Me.btnWrite.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblFile)
        Me.GroupBox1.Controls.Add(Me.btnFile)
        Me.GroupBox1.Location = New System.Drawing.Point(23, 22)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(408, 52)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Firmware"
        '
        'lblFile
        '
        Me.lblFile.AutoSize = True
        Me.lblFile.Location = New System.Drawing.Point(17, 23)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(39, 13)
        Me.lblFile.TabIndex = 1
        Me.lblFile.Text = "Label1"
        '
        'btnFile
        '
        Me.btnFile.Location = New System.Drawing.Point(341, 20)
        Me.btnFile.Name = "btnFile"
        Me.btnFile.Size = New System.Drawing.Size(52, 19)
        Me.btnFile.TabIndex = 0
        Me.btnFile.Text = "Zmień"
        Me.btnFile.UseVisualStyleBackColor = True
        '
        'pbSend
        '
        Me.pbSend.Location = New System.Drawing.Point(23, 95)
        Me.pbSend.Name = "pbSend"
        Me.pbSend.Size = New System.Drawing.Size(306, 17)
        Me.pbSend.TabIndex = 2
        Me.pbSend.Visible = False
        '
        'timStart
        '
        Me.timStart.Interval = 500
        '
        'ofdFirmware
        '
        Me.ofdFirmware.FileName = "OpenFileDialog1"
        '
        'timProgress
        '
        Me.timProgress.Interval = 50
        '
        'frmProgrammer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(453, 142)
        Me.Controls.Add(Me.pbSend)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnWrite)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmProgrammer"
        Me.Text = "mireZa USB Programmer"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnWrite As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents btnFile As System.Windows.Forms.Button
    Friend WithEvents pbSend As System.Windows.Forms.ProgressBar
    Friend WithEvents timStart As System.Windows.Forms.Timer
    Friend WithEvents ofdFirmware As System.Windows.Forms.OpenFileDialog
    Friend WithEvents timProgress As System.Windows.Forms.Timer

End Class
